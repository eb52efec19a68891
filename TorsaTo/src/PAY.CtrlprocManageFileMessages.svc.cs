using DevTrends.WCFDataAnnotations;
using ZALDALIN;
using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        #region Ctrlproc
        #region Common
        public partial class Ctrlproc
        {

        }
        /// <summary>
        /// Request for the control-process list; its one flag has no validation attribute, so an
        /// omitted value stays at the bool default false.
        /// </summary>
        public class CtrlprocListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }
        }
        /// <summary>
        /// Reply for the control-process list, made of public fields rather than properties: the
        /// error, the widget profile, the processes, the workflows and the risk-transaction list.
        /// </summary>
        public class CtrlprocListRep
        {
            public Erreur error;
            public string widgetprofile;
            public List<Ctrlproc> ctrlprocs;
            public List<Workflow> workflows;
            public List<SELLATOR.RISKTRANS.Risktrans> risktranslist;
        }
        /// <summary>
        /// One name/value pair attached to a control point, where the name says which setting the
        /// value holds.
        /// </summary>
        public class CtrldatapointReq
        {
            /// <summary>
            /// Only the three listed names are accepted; any other string fails with the formatted
            /// message, where {0} becomes the member name.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "WHITELISTSINCETYPE", "WHITELISTSINCENB", "RISKTRANSACTIONID" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "HOUR", Required = true, Description = "Data type for White list control (HOUR or DAY) or for Transaction characteristics control (Risk transaction Id) ")]
            public string name { get; set; }
            /// <summary>
            /// No validation attribute sits on value, so a missing or free-form value is not
            /// rejected here; Required = true in the Swagger attribute only changes the generated
            /// description.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "3", Required = true, Description = "Data value for White list control or for Transaction characteristics control (Risk transaction Id) ")]
            public string value { get; set; }
        }

        /// <summary>
        /// Request shape for one control point: a type code plus its optional data pairs.
        /// </summary>
        public class CtrlpointReq
        {
            /// <summary>
            /// The type code is kept as a string and must be present and one of the eight listed
            /// codes, so "2" passes while "8" fails. RequiredAttribute also rejects an empty or
            /// whitespace-only string.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [EnsureElementInList(new[] { "1", "2", "3", "4", "5", "6", "7", "1001" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "2", Required = true, Description = "Control point type : 1 (White list control), 2 (Black list control), 3 (OFAC control), 4 (EU control), 5 (UN control), 6 (Transaction characteristics control), 7 (Payment behavior control), 1001 (Trustpair)")]
            public string type { get; set; }
            /// <summary>
            /// No attribute bounds this list, so null or an empty list is accepted at this level.
            /// </summary>
            [DataMember]
            public List<CtrldatapointReq> data { get; set; }
        }

        /// <summary>
        /// Request to create a control process; the product, description, workflow id and continue
        /// flag are all required.
        /// </summary>
        public class CtrlprocCreateReq
        {
            /// <summary>
            /// Required rejects null, empty and whitespace-only text, and StringLength caps the
            /// alias at 128 characters; a 129-character value fails with "must be at max 128
            /// characters long".
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Product alias (SXA, SXBE, X3, ...)")]
            public string product { get; set; }
            /// <summary>
            /// Capped at 70 characters, the same limit that searchdescription uses in the
            /// monitoring filter.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.StringLength(70, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Description")]
            public string description { get; set; }
            /// <summary>
            /// RegularExpressionAttribute requires the whole value to match, so the workflow id
            /// must be 1 to 16 digits: "12" passes, while "12a", "" or a 17-digit value fail.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "12", Required = true, Description = "Workflow id")]
            public string workflow { get; set; }
            /// <summary>
            /// A flag sent as the string "0" or "1"; "true" or "false" are not in the list and
            /// fail.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [EnsureElementInList(new[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "Enable file management when control point error : 0 (false) or 1 (true)")]
            public string continueafter { get; set; }
            /// <summary>
            /// No validation attribute sits on the list, so a create request may carry no control
            /// points at all.
            /// </summary>
            [DataMember]
            public List<Ctrlpoint> ctrlpoints { get; set; }
        }
        /// <summary>
        /// Reply to a create request; elmntid carries the identifier of the new element as a
        /// string.
        /// </summary>
        public class CtrlprocCreateRep
        {
            public Erreur error;
            public string elmntid;
        }
        public class CtrlprocUpdateRep
        {
            public Erreur error;
        }
        /// <summary>
        /// Request to update an existing control process, identified by elmntid, with a new set of
        /// control points.
        /// </summary>
        public class CtrlprocUpdateReq
        {
            /// <summary>
            /// Same 1-to-16-digit whole-value rule as the workflow id in the create request.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "12", Required = true, Description = "Control process id")]
            public string elmntid { get; set; }
            [DataMember]
            public List<Ctrlpoint> ctrlpoints { get; set; }
        }
        /// <summary>
        /// Reply to a delete request: the ids that were deleted, one id reported in error, and the
        /// ids left undeleted, plus the general error.
        /// </summary>
        public class CtrlprocDeleteRep
        {
            public List<string> ctrlprocdeletedlist;
            public string ctrlprocinerror;
            public List<string> ctrlprocnotdeletedlist;
            public Erreur error;
        }
        public class CtrlprocDeleteReq
        {
            /// <summary>
            /// The attribute receives the digit pattern and the limit 1000; its message covers both
            /// a badly formed item such as "1a" and a list longer than that limit. Required only
            /// rejects a null array, so an empty array is not stopped by it.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [DTS.EnsureElementRegularExpression("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new[] { "1", "2" }, Required = true, Description = "Control process id list")]
            public string[] ctrlprocslist { get; set; }
        }
        /// <summary>
        /// Same three-way shape as the delete reply, for activation.
        /// </summary>
        public class CtrlprocActivateRep
        {
            public List<string> ctrlprocactivatedlist;
            public string ctrlprocinerror;
            public List<string> ctrlprocnotactivatedlist;
            public Erreur error;
        }
        public class CtrlprocActivateReq
        {
            /// <summary>
            /// Same id-list rules as the delete request: each id follows the 1-to-16-digit pattern,
            /// with the limit of 1000 passed to the attribute.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [DTS.EnsureElementRegularExpression("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new[] { "1", "2" }, Required = true, Description = "Control process id list")]
            public string[] ctrlprocslist { get; set; }
        }
        /// <summary>
        /// Same three-way shape as the delete reply, for deactivation.
        /// </summary>
        public class CtrlprocDeactivateRep
        {
            public List<string> ctrlprocdeactivatedlist;
            public string ctrlprocinerror;
            public List<string> ctrlprocnotdeactivatedlist;
            public Erreur error;
        }
        public class CtrlprocDeactivateReq
        {
            /// <summary>
            /// Same id-list rules as the delete and activate requests.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [DTS.EnsureElementRegularExpression("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new[] { "1", "2" }, Required = true, Description = "Control process id list")]
            public string[] ctrlprocslist { get; set; }
        }
        /// <summary>
        /// One task line inside a monitored control-process run; type and status are plain strings.
        /// </summary>
        public class Ctrltask
        {
            public string type;
            public string status;
        }
        /// <summary>
        /// One monitoring row. The begin and end times are strings, and ctrltasks lists the tasks
        /// of that run.
        /// </summary>
        public class Ctrlprocmonitoring
        {
            public string idproc;
            public string description;
            public string status;
            public string begin;
            public string end;
            public string idfile;
            public string product;
            public List<Ctrltask> ctrltasks;
        }
        public class CtrlprocMonitoringFilter
        {
            /// <summary>
            /// The status filter is a single code string from "0" to "3"; leaving it null skips the
            /// list check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Status : 0 (Waiting), 1 (Pending), 2 (Success), 3 (Error)")]
            public string searchstatus { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(70, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Internal transfer process control", Required = false, Description = "Control process description")]
            public string searchdescription { get; set; }
            /// <summary>
            /// The file-id filter allows up to 37 characters, unlike the 50-character file ids of
            /// the managed-file requests.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(37, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "12", Required = false, Description = "File ID")]
            public string searchidfile { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Product (SXA, SXBE, X3)")]
            public string searchproduct { get; set; }
            /// <summary>
            /// DataType(DateTime) is metadata only in DataAnnotations and does not check the
            /// format, so a value that is not yyyy-MM-dd is not rejected by this attribute.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Begining date from : yyyy-MM-dd for a date")]
            public string searchbegindatefrom { get; set; }
            /// <summary>
            /// The described range is half-open: from 2020-11-19 to 2020-11-20 covers the single
            /// day 2020-11-19, because the end date is excluded.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Begining date to (excluded) : yyyy-MM-dd for a date")]
            public string searchbegindateto { get; set; }
        }
        public class CtrlprocMonitoringReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public CtrlprocMonitoringFilter filter { get; set; }
            /// <summary>
            /// Asks for the total count; when omitted it stays false.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of files : true or false (default)")]
            public bool bGetCount { get; set; }
            /// <summary>
            /// The default "IDFILE" is one of the listed columns, so a request that omits the sort
            /// column still passes validation.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "IDPROC", "DESCRIPTION", "STATUS", "BEGIN", "END", "IDFILE", "PRODUCT" }, ErrorMessage = "Value for {0} is incorrect.")]            
            [SwaggerWcfProperty(Example = "SERVICE", Required = false, Description = "Sorted column : ID, DESCRIPTION, STATUS, BEGIN, END, IDFILE (default), PRODUCT")]
            public string sortedColumn { get; set; } = "IDFILE";
            /// <summary>
            /// The default "DESC" is in the allowed list; lowercase "desc" is not listed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]            
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            /// <summary>
            /// Range(1, 1000) accepts both bounds, so 1000 (the default) passes while 0 or 1001
            /// fail with "must be between 1 and 1000".
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            /// <summary>
            /// Pages start at 1; 0 fails and 100000 is the highest page that can be requested.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }
        /// <summary>
        /// Monitoring reply: the error, one page of rows and totalRecords for the whole filtered
        /// set.
        /// </summary>
        public class CtrlprocMonitoringRep
        {
            public Erreur error;
            public List<Ctrlprocmonitoring> ctrlprocs;
            public int totalRecords;
        }
        #endregion
        #endregion

        #region Paycopyright
        public class PayCopyrightsGetRep
        {
            public Erreur error;
            public List<string> products;
            public string widgetprofile;
            public bool copyrights = true;
        }

        public class PayCopyrightsGetReq
        {
            /// <summary>
            /// The widget is required and must be one of the six listed codes; the comparison is
            /// against these exact strings.
            /// </summary>
            [System.ComponentModel.DataAnnotations.Required]
            [DataMember]
            [EnsureElementInList(new[] { "PAYBULK", "PAYMON", "PAYSEC", "PAYWORKFLOW", "PAYCTRLPROC", "PAYMANAGEFILE" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "PAYMON", Required = true, Description = "Payment widget : PAYBULK, PAYMON, PAYSEC, PAYWORKFLOW, PAYCTRLPROC, PAYMANAGEFILE")]
            public string widget { get; set; }
        }
        #endregion

        #region PayManageFile
        #region PayManageFileParentList
        /// <summary>
        /// Filter for the managed-file parent list; every member is optional, and a null member
        /// carries no constraint.
        /// </summary>
        public class PayManageFileParentListFilter
        {
            /// <summary>
            /// Account filter of up to 34 characters, matched exactly or partially as described.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string searchaccount { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Execution date from : yyyy-MM-dd for a date")]
            public string searchexecdatefrom { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Execution date to (excluded) : yyyy-MM-dd for a date")]
            public string searchexecdateto { get; set; }
            /// <summary>
            /// Operator for the first amount bound; it accepts all five comparisons, so this bound
            /// can be an exact match or a lower or upper limit.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Amount 1 type")]
            public string searchamount1type { get; set; }
            /// <summary>
            /// The amount is a string with a Currency data-type hint, which does not check that it
            /// is numeric.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Amount 1")]
            public string searchamount1 { get; set; }
            /// <summary>
            /// The second operator only allows "&lt;" or "&lt;=", so the second amount works as an
            /// upper bound: "&gt;" 2000.32 with "&lt;=" 4000.54 describes the band above 2000.32 up
            /// to 4000.54.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<=", Required = false, Description = "Amount 2 type")]
            public string searchamount2type { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.54", Required = false, Description = "Amount 2")]
            public string searchamount2 { get; set; }

            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(70, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "01", Required = false, Description = "Exact or partial workflow label")]
            public string searchdescription { get; set; }
            /// <summary>
            /// Company-name filter of up to 250 characters.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(250, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "COMPANY", Required = false, Description = "Exact or partial company name")]
            public string searchpayor { get; set; }
            /// <summary>
            /// The status filter is one code string from "10" to "22"; each code is named in the
            /// description next to it.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "10", Required = false, Description = "10: INCREASING, 11: INCREASING_ERROR, 12: INCREASING_RUNNING, 13: PAYMENT_PROCESSING_ERROR, 14: PAYMENT_PROCESSING_RUNNING, 15: PAYMENT_RECEIPT_ERROR, 16: PAYMENT_RECEIPT_RUNNING, 17: PROCESSING_ERROR, 18: PROCESSING_RUNNING, 19: TO_PROCESS, 20: COMPLIANCE_CHECKING, 21: COMPLIANCE_DISSOCIATION_ERROR, 22: FATAL_ERROR" )]
            public string searchstatus { get; set; }
            /// <summary>
            /// Three-state filter where "1" means yes, "0" no and "2" none, sent as strings.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] {"1", "0", "2"}, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "1: yes 0: no 2: none")]
            public string searchfileano { get; set; }
        }
        /// <summary>
        /// Paged and sorted request for the managed-file parent list.
        /// </summary>
        public class PayManageFileParentListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public PayManageFileParentListFilter filter { get; set; }
            /// <summary>
            /// nameof yields only the simple member name, so the default is "datedepot", which is
            /// in the allowed list; renaming that member on ParentFile changes this default, and
            /// the new name must still be in the list.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "id", "datedepot", "description", "status", "afano", "nbrtrn" }, ErrorMessage = "Value for {0} is incorrect.")]           
            [SwaggerWcfProperty(Example = "id", Required = false, Description = "Sorted column : id, datedepot (default), description, status, afano, nbrtrn")]
            public string sortedColumn { get; set; } = nameof(DTSCOMMONPAY.MANAGEFILE.ParentFile.datedepot);
            [DataMember]
            [EnsureElementInList(new[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]            
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            [DataMember]
            [System.ComponentModel.DataAnnotations.Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            [DataMember]
            [System.ComponentModel.DataAnnotations.Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }
        /// <summary>
        /// Reply for the parent list: the error, the total record count and the ParentFile rows of
        /// the requested page.
        /// </summary>
        public class PayManageFileParentListRep
        {
            public Erreur error;
            public int totalRecords;
            public List<DTSCOMMONPAY.MANAGEFILE.ParentFile> parentlist;
        }
        #endregion
        #region PayManageFileParentDataList
        /// <summary>
        /// Filter for the transactions of a parent file; every member is optional.
        /// </summary>
        public class PayManageFileParentDataListFilter
        {
            /// <summary>
            /// "0" selects transactions still to process and "1" those already processed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Transactions : 0:Transactions to process , 1:Transaction processed")]
            public string searchtrn { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string searchaccount { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Execution date from : yyyy-MM-dd for a date")]
            public string searchexecdatefrom { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Execution date to (excluded) : yyyy-MM-dd for a date")]
            public string searchexecdateto { get; set; }
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(250, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "COMPANY", Required = false, Description = "Exact or partial company name")]
            public string searchpayor { get; set; }
            /// <summary>
            /// A link-file id of up to 50 characters, the same maximum length as the fileid pattern
            /// of the managed-file requests.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = false, Description = "Link file id")]
            public string searchlinkfile { get; set; }

        }
        /// <summary>
        /// Paged and sorted request for the transactions of a parent file.
        /// </summary>
        public class PayManageFileParentDataListReq
        {
            /// <summary>
            /// Unlike the other list requests, sortedColumn has no initializer, so it stays null
            /// when omitted, and a null value skips the list check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ref", "payor", "acctdeb", "payee", "acctcredcntry", "date", "amount", "urgt", "fees", "motif", "ecomotif" }, ErrorMessage = "Value for {0} is incorrect.")]            
            [SwaggerWcfProperty(Example = "ref", Required = false, Description = "Sorted column : ref, payor, acctdeb, payee, acctcredcntry, date (default), amount, urgt, fees, motif, ecomotif")]
            public string sortedColumn { get; set; }
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public PayManageFileParentDataListFilter filter { get; set; }
            [DataMember]
            [EnsureElementInList(new[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            [DataMember]
            [System.ComponentModel.DataAnnotations.Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            [DataMember]
            [System.ComponentModel.DataAnnotations.Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }
        /// <summary>
        /// Reply for the transaction list: the error, the total record count and the ParentFileData
        /// rows of the page.
        /// </summary>
        public class PayManageFileParentDataListRep
        {
            public Erreur error;
            public int totalRecords;
            public List<DTSCOMMONPAY.MANAGEFILE.ParentFileData> parentdatalist;
        }
        #endregion
        #region PayManageFileEdition
        /// <summary>
        /// Request for the content of one managed file, identified by fileid.
        /// </summary>
        public class PayManageFileEditionReq
        {
            /// <summary>
            /// The whole value must be 1 to 50 letters, digits or hyphens; the 36-character GUID
            /// example passes, while braces or spaces fail.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }
        }
        /// <summary>
        /// Reply carrying the file content as a string.
        /// </summary>
        public class PayManageFileEditionRep
        {
            public Erreur error;
            public string filecontent;
        }
        #endregion
        #region PayManageFileDropOut
        /// <summary>
        /// Request to drop out one managed file, with an optional cause.
        /// </summary>
        public class PayManageFileDropOutReq
        {
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }

            /// <summary>
            /// StringLength accepts null, so the cause may be omitted; a cause longer than 256
            /// characters fails.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(256, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Duplicate file", Required = false, Description = "Cause of the drop out")]
            public string cause { get; set; }
        }
        public class PayManageFileDropOutRep
        {
            public Erreur error;
        }
        #endregion
        #region PayManageFileEndWorkFlow
        /// <summary>
        /// Request to end the workflow of one managed file, identified by the same GUID-style
        /// fileid.
        /// </summary>
        public class PayManageFileEndWorkFlowReq
        {
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }
        }
        public class PayManageFileEndWorkFlowRep
        {
            public Erreur error;
        }
        #endregion
        #region PayManageFileGenLinkFile
        /// <summary>
        /// Key for one transaction, made of the file id, the transaction position and hpnum; all
        /// three are required.
        /// </summary>
        public class ParentFileDataKey
        {
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }
            /// <summary>
            /// The position must be 1 to 25 digits, which is more than a long can hold, so it stays
            /// a string.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[0-9]{1,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Trn position")]
            public string pos { get; set; }
            /// <summary>
            /// As a string, hpnum keeps leading zeros, so "0001" stays distinct from "1"; it must
            /// be 1 to 25 digits.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            [System.ComponentModel.DataAnnotations.RegularExpression("[0-9]{1,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "0001", Required = true, Description = "Rm id")]
            public string hpnum { get; set; }
        }
        /// <summary>
        /// Request to generate a link file from a list of transaction keys.
        /// </summary>
        public class PayManageGenLinkFileReq
        {
            /// <summary>
            /// Required on a list only rejects null, so an empty trnlist passes this attribute.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.Required]
            public List<ParentFileDataKey> trnlist { get; set; }
        }
        public partial class PayManageGenLinkFileRep
        {
            /// <summary>
            /// Reply to link-file generation, with linkfileid holding the id of the generated file.
            /// </summary>
            public Erreur error;
            public string linkfileid;
        }
        #endregion

        #endregion
    }
}

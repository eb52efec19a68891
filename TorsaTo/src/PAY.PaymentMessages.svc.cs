/*
 * Declares the data side of the PAY payment service: numeric right codes for permission checks,
 * process-wide settings and widget data held in static fields, and the request and response
 * classes its operations exchange. Request classes carry DataAnnotations and list checks that
 * constrain each incoming value, plus Swagger property metadata that documents examples and
 * whether a field is required. Response classes mostly pair an Erreur block with plain public
 * result fields. Every static field here belongs to the type rather than to a service instance, so
 * all requests handled in the process read and write the same values.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.ServiceModel;
using System.Runtime.Serialization;
using Microsoft.Win32;
using System.Web;
using ZALDALIN;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;
using System.IO;
using System.IO.Compression;
using System.Xml;
using System.Security.Cryptography;
using System.Threading;
using System.ComponentModel.DataAnnotations;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Fixed message text for permission failures, held once at type level.
        /// </summary>
        private static string _PERMISSION_ERROR_MSG_ = "Permission error";
        /// <summary>
        /// Right codes for instant, mass and monitoring actions. Codes are not laid out in one run
        /// per group: the monitoring job-list right is 6217, its check-job siblings run from 6222
        /// to 6226, and file tracking jumps to 6271 and 6272.
        /// </summary>
        private static int _RIGHT_INSTANT_REQUEST_ = 6202;
        private static int _RIGHT_MASS_FOLLOWJOB_ = 6205;
        private static int _RIGHT_MASS_CREATEJOB_ = 6206;
        private static int _RIGHT_MON_LISTJOB_ = 6217;
        private static int _RIGHT_MON_DOWNLOADREQ_CHECKJOB_ = 6222;
        private static int _RIGHT_MON_DOWNLOADREP_CHECKJOB_ = 6223;
        private static int _RIGHT_MON_RELAUNCH_CHECKJOB_ = 6224;
        private static int _RIGHT_MON_DELETE_CHECKJOB_ = 6225;
        private static int _RIGHT_MON_LIST_CHECKJOB_ = 6226;
        private static int _RIGHT_MON_FILETRACKING_LIST_ = 6271;
        private static int _RIGHT_MON_FILETRACKING_DOWNLOAD_ = 6272;

        /// <summary>
        /// Security codes sit inside the monitoring range, with follow at 6220 and validate at
        /// 6221, just below the check-job codes that start at 6222. A code's group therefore cannot
        /// be told from its numeric range.
        /// </summary>
        private static int _RIGHT_SEC_VALIDJOB_ = 6221;
        private static int _RIGHT_SEC_FOLLOWJOB_ = 6220;

        /// <summary>
        /// Workflow rights run from 6231 to 6237, going from create at 6232 straight to update at
        /// 6234.
        /// </summary>
        private static int _RIGHT_WORKFLOW_ACCESS_ = 6231;
        private static int _RIGHT_WORKFLOW_CREATE_ = 6232;
        private static int _RIGHT_WORKFLOW_UPDATE_ = 6234;
        private static int _RIGHT_WORKFLOW_DELETE_ = 6235;
        private static int _RIGHT_WORKFLOW_ACTIVATE_ = 6236;
        private static int _RIGHT_WORKFLOW_DEACTIVATE_ = 6237;

        /// <summary>
        /// Control-process rights mirror the workflow block ten higher, from 6241 to 6247 with the
        /// same gap after create, plus a monitoring right at 6248.
        /// </summary>
        private static int _RIGHT_CTRLPROC_ACCESS_ = 6241;
        private static int _RIGHT_CTRLPROC_CREATE_ = 6242;
        private static int _RIGHT_CTRLPROC_UPDATE_ = 6244;
        private static int _RIGHT_CTRLPROC_DELETE_ = 6245;
        private static int _RIGHT_CTRLPROC_ACTIVATE_ = 6246;
        private static int _RIGHT_CTRLPROC_DEACTIVATE_ = 6247;
        private static int _RIGHT_CTRLPROC_MONITORING_ = 6248;

        /// <summary>
        /// File-management rights take the consecutive codes 6251 to 6258, one per action on a
        /// managed file.
        /// </summary>
        private static int _RIGHT_MANAGEFILE_OPTION_ = 6251;
        private static int _RIGHT_MANAGEFILE_ACCESSLIST_ = 6252;
        private static int _RIGHT_MANAGEFILE_ACCESSDET_ = 6253;
        private static int _RIGHT_MANAGEFILE_EDITION_ = 6254;
        private static int _RIGHT_MANAGEFILE_ENDWORKFLOW_ = 6255;
        private static int _RIGHT_MANAGEFILE_DROPOUTFILE_ = 6256;
        private static int _RIGHT_MANAGEFILE_MODDATAFILE_ = 6257;
        private static int _RIGHT_MANAGEFILE_DELLINKFILE_ = 6258;

        /// <summary>
        /// Marker text that stands for a missing value. Because it is a non-empty string,
        /// string.IsNullOrEmpty returns false for it, so any test for absence must compare against
        /// this exact text.
        /// </summary>
        private static string _NULL_ = "_NULL_";

        /// <summary>
        /// Process-wide debug switch that starts off. Because it is static, changing it affects
        /// every request in the process.
        /// </summary>
        public static bool Debug = false;

        /// <summary>
        /// Default widget model starts as empty text, and temporary files are not kept unless this
        /// flag is set.
        /// </summary>
        public static string DefaultWidgetModel = "";
        public static bool KeepTmpFile = false;
        /// <summary>
        /// Non-generic Hashtables created with an initial capacity of 2; they grow as entries are
        /// added. Keys and values are held as object, so readers must cast what they take out, and
        /// the indexer returns null for a missing key instead of throwing.
        /// </summary>
        public static Hashtable HashFollowFileCmd = new Hashtable(2);
        public static Hashtable HashSendFileCmd = new Hashtable(2);
        /// <summary>
        /// Same Hashtable shape as the two above, for the trustpair mode and bearer-token entries.
        /// </summary>
        public static Hashtable HashTrustpairMode = new Hashtable(2);
        public static Hashtable HashTrustpairBearerToken = new Hashtable(2);
        /// <summary>
        /// Both event maps start null, so each must be assigned a dictionary before any lookup or
        /// add, or a NullReferenceException follows. An AutoResetEvent releases one waiting thread
        /// per Set and then resets itself.
        /// </summary>
        public static Dictionary<string, AutoResetEvent> ShutdownPayEventTask1 = null;
        public static Dictionary<string, AutoResetEvent> ShutdownPayEventTask3 = null;
        /// <summary>
        /// Defaults kept as text: flow mode NONE, finding mode AUTOMATIC, and an empty root path.
        /// </summary>
        public static string PayFlowMode = "NONE";
        public static string PayFindingMode = "AUTOMATIC";
        public static string AfBkfileRoot = "";
        /// <summary>
        /// Cached install path and web host name. Both start null, which is distinct from the
        /// empty-string defaults above.
        /// </summary>
        static string m_strInstallPath = null;
        static string m_strWebsitehost = null;

        /// <summary>
        /// One default-model entry, binding a tenant name to a model and an initial catalog.
        /// </summary>
        private class defaultwidgetmodel
        {
            public string tenant { get; set; }
            public string model { get; set; }
            public string initcatalog { get; set; }
        }

        /// <summary>
        /// Container with one list of tenant entries; the property shares its element type's
        /// lowercase name.
        /// </summary>
        private class WidgetDefaultModelList
        {
            public List<defaultwidgetmodel> defaultwidgetmodel { get; set; }
        }
        /// <summary>
        /// Per-widget pair of a profile name and an initial catalog.
        /// </summary>
        private class WidgetInfos
        {
            public string Profile { get; set; }
            public string InitCatalog { get; set; }
        }
        /// <summary>
        /// Settings for one key of the widget cache: a map from a string key to its profile and
        /// catalog pair, plus a transport workgroup that starts as empty text rather than null.
        /// </summary>
        private class WidgetInfo
        {
            public Dictionary<string, WidgetInfos> DicoWidgetInfos { get; set; }
            public string TransportWorkgroup { get; set; } = "";
        }
        /// <summary>
        /// XPath navigator over widget XML, null until one is assigned. An XPathNavigator holds a
        /// current position; Clone gives an independent copy for separate traversal.
        /// </summary>
        static System.Xml.XPath.XPathNavigator m_objNavXmlWidget = null;

        /// <summary>
        /// Widget cache keyed by string. Dictionary throws on a duplicate Add and on indexing a
        /// missing key, so TryGetValue or ContainsKey is the way to probe it.
        /// </summary>
        static Dictionary<string, WidgetInfo> m_dicWidgetInfo = new Dictionary<string, WidgetInfo>();

        /// <summary>
        /// The six widget names known to the service.
        /// </summary>
        static string[] m_arrListWidget = { "PAYBULK", "PAYMON", "PAYSEC", "PAYWORKFLOW", "PAYCTRLPROC" , "PAYMANAGEFILE" };

        /// <summary>
        /// Error block carried inside responses. A new instance has number 0 and an empty
        /// description.
        /// </summary>
        public class Erreur
        {
            public int number = 0;
            public string description = "";
        }

        /// <summary>
        /// Payload for an integration file: sageid is required and at most 128 characters, file is
        /// required, cset and encodage allow at most 25 characters, and linkfile at most 2048.
        /// </summary>
        public class DataPayIntFile
        {
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sageid { get; set; }

            /// <summary>
            /// RegularExpressionAttribute must match the whole value, so any character other than
            /// letters, digits, plus, slash and equals fails. Only the alphabet is checked here,
            /// not the length or where the padding sits.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            public string file { get; set; }

            /// <summary>
            /// StringLength sets only a maximum and lets null pass. Required is absent, so this
            /// field may be omitted.
            /// </summary>
            [DataMember]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string cset { get; set; }

            [DataMember]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string encodage { get; set; }

            [DataMember]
            [StringLength(2048, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string linkfile { get; set; }
        }

        /// <summary>
        /// Result of a file operation: an error block, file content and a link, exposed as public
        /// fields rather than properties.
        /// </summary>
        public class RetourPayFile
        {
            public Erreur error;
            public string file;
            public string linkfile;
        }

        /// <summary>
        /// Answer to a batch post: the created job id and the error block.
        /// </summary>
        public class PayPostTrnRep
        {
            public String idjob;
            public Erreur error;
        }


        /// <summary>
        /// Batch submission of transactions. The file value is bound to the base64 character set
        /// and, per its Swagger text, holds gzip-compressed JSON.
        /// </summary>
        public class PayPostTrnReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "H4sICCcIEVsAC3Z0c19vay5qc29uAI2UX2vCMBTF3wW/Q+nz2PrP1u0t1lYCW3WpgjD2EGuUgE0ljTCRffcl7XRWltrz0kv5nZubkzYno98zDMOcc8xKnAlaMPPF+KjfSp0u1Q01P+6JJM05ioD5cA3BsjxQtgVbwsQIhgoCEwRjNJu5rttkx2QlCt4JhYwKioXsPMNcHBOcV+unYBIZMQJJGN3h1dR4B9fKZTuuN/CD4XOrJywOTHD5WFdLxei/4dUgduskNdepGcgy0RmstxKjwLeVHCX3T56nM57Pzm4CI8LIhmYU82a66QzARIvejBulTTLkZE1/Y2rreOY6tgPb8weTTidRlL6B5XKpRbs2vYQapUNvIKUiDQL/Ir1Pk+nVHwNyNYViBpbUo2XdQcckozneJSvlcbRwVW4IF+GBc8KyY7WBBdIaEJG0BOss3hfwFY6QOhbLfrL8J3uodUZfJDuoYoxF5bZsy3esFgciuKyuFFPeE+k00YJQHhAOi3yP2RGyNc2wDLZaQmtZcHVv3MBn9rsqPvs9WfwAoFfQLuUEAAA=", Required = true, Description = "JSON flow zipped with gzip and base64 encoded")]
            public string file { get; set; }

            /// <summary>
            /// The pattern \w matches letters, digits and underscore, Unicode letters included in
            /// .NET, so SXA or Client_1 pass and a hyphen or space fails. The length is 1 to 128
            /// because the attribute matches the full string.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier initied in payment module")]
            public string origin { get; set; }

            /// <summary>
            /// The count is sent as a string of 1 to 16 digits, for example 1 or 0042. Sixteen
            /// digits can exceed the Int32 range, so parsing it needs a long. In .NET, \d also
            /// matches non-ASCII decimal digits.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("\\d{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Number of transactions present in the file.")]
            public string nbroftrn { get; set; }

            /// <summary>
            /// Mode must be one of the four listed names. It is initialized to APPLICANT when an
            /// instance is constructed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "CENTRAL", "PAYEE", "PAYOR", "APPLICANT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "APPLICANT", Required = false, Description = "Working mode of the payment factory." +
                "You can use the following modes : CENTRAL,PAYEE,PAYOR,APPLICANT. " +
              "The default mode is APPLICANT")]
            public string mode { get; set; } = "APPLICANT";

            /// <summary>
            /// Enrichment flag is the text 0 or 1, not a bool, and it is initialized to 0.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Active enrichment task : 0:NO,1:YES. The default mode is 0")]
            public string enrichment { get; set; } = "0";
        }

        /// <summary>
        /// Follow answer: job id, error block, a file payload and a message.
        /// </summary>
        public class FollowBatchRep
        {
            public string idjob;
            public Erreur error;
            public string file;
            public string message;
        }

        /// <summary>
        /// Follow request for one job. idjob accepts 1 to 50 letters, digits and hyphens, so a
        /// 36-character hyphenated GUID fits. origin here is checked by length only, while
        /// PayPostTrnReq requires word characters.
        /// </summary>
        public class FollowBatchReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string idjob { get; set; }

            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier initied in payment module")]
            public string origin { get; set; }
        }

        /// <summary>
        /// Instant single-transaction request. bank allows letters, digits and spaces up to 50
        /// characters, and code and trn must be non-empty base64-alphabet text.
        /// </summary>
        public class PayPostUnitInstReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9 ]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "BBVAES", Required = true, Description = "Code of bank api")]
            public string bank { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "ixgwdx", Required = true, Description = "Code of authentication")]
            public string code { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "", Required = true, Description = "JSON flow base64 encoded")]
            public string trn { get; set; }

            /// <summary>
            /// Because the whole value must match, only YES or NO passes, case sensitive; yes or
            /// NOPE fail.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("YES|NO", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "YES|NO", Example = "YES", Required = true, Description = "base64 encoded data")]
            public string redirecturladdon { get; set; }
         }

        /// <summary>
        /// Answer to an instant request: an error block and a data string.
        /// </summary>
        public class PayPostUnitInstRep
        {
            public Erreur error;
            public string data;
        }


        /// <summary>
        /// Validation request for an instant transaction; auth and trn are both required
        /// base64-alphabet text.
        /// </summary>
        public class PayValidUnitInstReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9 ]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "BBVAES", Required = true, Description = "Code of bank api")]
            public string bank { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "", Required = true, Description = "Authorization base64 encoded")]
            public string auth { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "", Required = true, Description = "Transaction JSON flow base64 encoded")]
            public string trn { get; set; }
        }

        /// <summary>
        /// Validation outcome: a created flag, a description and an operation id.
        /// </summary>
        public class ValidUnitIns
        {
            public bool created;
            public string desc;
            public string opeid;
        }

        public class PayValidUnitInstRep
        {
            public Erreur error;
            public ValidUnitIns result;
        }

        /// <summary>
        /// One bank API entry with its code, description and secu value.
        /// </summary>
        public class BankApi
        {
            public string code;
            public string desc;
            public string secu;
        }

        /// <summary>
        /// List of bank API entries alongside the error block.
        /// </summary>
        public class BankApiRep
        {
            public Erreur error;
            public List<BankApi> bankapilist;
        }

        /// <summary>
        /// One reference to look up, required and at most 128 characters.
        /// </summary>
        public class TrnRef
        {
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "REF00123", Required = true, Description = "transaction reference.")]
            public string TransactionReference { get; set; }
        }

        /// <summary>
        /// Reference check request. origin uses the same word-character rule as batch posts, and
        /// TransactionReferenceList carries no attribute of its own, so a missing list is not
        /// rejected by an attribute on this property.
        /// </summary>
        public class CheckTrnRefReq
        {
            [DataMember]
            [Required]
            [RegularExpression("\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier initied in payment module")]
            public string origin { get; set; }

            public List<TrnRef> TransactionReferenceList { get; set; }
        }

        /// <summary>
        /// One matching transaction: job, type, debtor and creditor accounts, a decimal amount and
        /// the currency. The execution date is kept as text, not as a DateTime.
        /// </summary>
        public class TrnFindData
        {
            public string IdJob { get; set; }
            public string TransactionType { get; set; }
            public string DebtorAcctId { get; set; }
            public string CreditorAcctId { get; set; }
            public decimal TransactionAmount { get; set; }
            public string TransactionTransfertCurrency { get; set; }
            public string TransactionExecutionDate { get; set; }
        }

        /// <summary>
        /// Per-reference answer that pairs the reference with a found flag and the list of matching
        /// transactions.
        /// </summary>
        public class TrnRefData
        {
            public string TransactionReference { get; set; }
            public Boolean TransactionFound { get; set; }
            public List<TrnFindData> TransactionList { get; set; }
        }

        public class CheckTrnRefRep
        {
            public Erreur error;
            public List<TrnRefData> TransactionReferenceList { get; set; }
        }

        /// <summary>
        /// Optional job-list filters. Every member is optional, because the pattern and list
        /// attributes let a null value through.
        /// </summary>
        public class PayJobListFilter
        {
            [DataMember]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = false, Description = "Filter by Id Job.")]
            public string idjob { get; set; }

            /// <summary>
            /// Status code 1, 2 or 3, sent as a string, with meanings given in the Swagger text.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Filter by Status : 1 for in progress, 2 for Completed with error, 3 for Completed with success.")]
            public string statusjob { get; set; }

            /// <summary>
            /// Period code from 1 to 7, also sent as a string.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "filter by creation datetime period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year")]
            public string periodjob { get; set; }

        }

        /// <summary>
        /// One page of jobs, returned with the total record count and the error block.
        /// </summary>
        public class PayJobListRep
        {
            public Erreur error;
            public List<PayJob> payjoblist;
            public int totalRecords;
        }

        /// <summary>
        /// Paging and sorting request for the job list.
        /// </summary>
        public class PayJobListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public PayJobListFilter filter { get; set; }

            /// <summary>
            /// Both flags are plain bools and default to false.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }


            /// <summary>
            /// Sort column is limited to idjob, status or datecrea.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "idjob", "status", "datecrea" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "idjob", Required = false, Description = "Sorted column : idjob (default), status, datecrea")]
            public string sortedColumn { get; set; } = "datecrea";

            /// <summary>
            /// Sort order is limited to asc or desc and is initialized to desc.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "asc", "desc" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "asc", Required = false, Description = "Sort order : asc, desc (default)")]
            public string sortOrder { get; set; } = "desc";


            /// <summary>
            /// Range rejects values outside 1 to 1000; the page size starts at 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number from 1 to 100000, starting at 1; for example, pageSize 100 with
            /// currentPage 3 names the third block of 100.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Answer carrying a job id and its original JSON flow text.
        /// </summary>
        public class PayJsonFlowOriRep
        {
            public Erreur error;
            public string idjob;
            public string jsonori;
        }

        /// <summary>
        /// Job id for the original flow, with the same rule as other job ids: 1 to 50 letters,
        /// digits or hyphens.
        /// </summary>
        public class PayJsonFlowOriReq
        {
            [Required]
            [DataMember]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "Id Job For Payment.")]
            public string payidjob { get; set; }
        }

        /// <summary>
        /// Answer for a generated file: error block, file id and file content.
        /// </summary>
        public class PayFileGenRep
        {
            public Erreur error;
            public string idfile;
            public string paygenfile;
        }

        /// <summary>
        /// The file id here is digits only, 1 to 16 of them, while the tracking and download
        /// requests accept letters and hyphens as well.
        /// </summary>
        public class PayFileGenReq
        {
            [Required]
            [DataMember]
            [RegularExpression("[0-9]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Id file For Payment.")]
            public string payidfile { get; set; }
        }

        /// <summary>
        /// Anomaly label with its transaction count.
        /// </summary>
        public class PayFileTrackingStatusTaskAno
        {
            public string anomaly;
            public int nbtrans;
        };

        /// <summary>
        /// One dated status step with infos and an anomaly list; the date is kept as text.
        /// </summary>
        public class PayFileTrackingStatus
        {
            public string statusdate;
            public string status;
            public string infos;
            public List<PayFileTrackingStatusTaskAno> anolist;
        };

        /// <summary>
        /// Tracking answer: the list of status steps and the error block.
        /// </summary>
        public class PayFileTrackingRep
        {
            public Erreur error;
            public List<PayFileTrackingStatus> statuslist;
        };

        /// <summary>
        /// Tracking and download requests share the same checks: fileid of 1 to 50 letters, digits
        /// or hyphens, and origin of 1 to 128 word characters.
        /// </summary>
        public class PayFileTrackingReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "Id File.")]
            public string fileid { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier")]
            public string origin { get; set; }
        }

        /// <summary>
        /// Download request, validated exactly like the tracking request above.
        /// </summary>
        public class PayFileDownloadReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "Id File.")]
            public string fileid { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier")]
            public string origin { get; set; }
        }

        /// <summary>
        /// Download answer with the error block and the file content.
        /// </summary>
        public class PayFileDownloadRep
        {
            public Erreur error;
            public string file;
        }

        /// <summary>
        /// Lookup request for a transaction code and an issuing agent BIC, keyed by job id, bank
        /// BIC and payment profile.
        /// </summary>
        public class SxaCodetrnIssuingagentbicReq
        {
            [Required]
            [DataMember]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "Id Job For Payment.")]
            public string payidjob { get; set; }

            /// <summary>
            /// Exactly eight uppercase letters or digits. An eleven-character BIC or any lowercase
            /// input fails the whole-value match.
            /// </summary>
            [Required]
            [DataMember]
            [RegularExpression("[A-Z0-9]{8}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "BNPAFRPP", Pattern = "[A-Z0-9]{8}", Required = true, Description = "BIC Bank")]
            public string bicbank { get; set; }

            /// <summary>
            /// Profile is free text of at most 64 characters, for example SCT VTSDOM 001.001.03.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SCT VTSDOM 001.001.03", Required = true, Description = "payment profil.")]
            public string profilpay { get; set; }
        }
        /// <summary>
        /// Lookup answer holding the transaction code and the issuing agent BIC.
        /// </summary>
        public class SxaCodetrnIssuingagentbicRep
        {
            public Erreur error;
            public string codetrn { get; set; }
            public string issuingagentbic { get; set; }
        }

        public partial class FrpSessionConnInfoReq
        {
            /// <summary>
            /// Transaction code of at most 25 characters.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "PAYSUPP", Required = true, Description = "transaction code corresponding to the client code in COM contract or in external file")]
            public string codetrn { get; set; }

            /// <summary>
            /// Issuing agent BIC of at most 11 characters, so both the 8- and the 11-character
            /// forms pass here, unlike the strict eight of the lookup request.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(11, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "PSSTFRPPSCE", Required = true, Description = "issuing agent bic")]
            public string issuingagentbic { get; set; }

            /// <summary>
            /// Parties is optional text of at most 128 characters.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Examplecorp", Required = false, Description = "parties")]
            public string parties { get; set; }
            /// <summary>
            /// Job id, with the same 1 to 50 letter, digit or hyphen rule.
            /// </summary>
            [Required]
            [DataMember]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "Id Job For Payment.")]
            public string payidjob { get; set; }

            /// <summary>
            /// filedata is optional, but when present it must be base64-alphabet text.
            /// </summary>
            [DataMember]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "", Required = false, Description = "payment file zipped with gzip and base64 encoded")]
            public string filedata { get; set; }
        }


    }
}

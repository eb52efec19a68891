/*
 * Declares the request and response message shapes for the payment-control service: submitting a
 * compressed transaction flow for control, following and listing control jobs, fetching their
 * stored flows, deleting or relaunching them, and managing workflows and control procedures.
 * Request classes carry DataAnnotations rules that reject malformed input before a handler runs,
 * and Swagger attributes that describe each field and give examples for the published API.
 * Response classes are plain holders whose first slot is the Erreur value, followed by the result
 * fields. Job ids and workflow ids link the shapes: idjob returned by PayPostTrnToCtrlRep is the
 * key that the follow, get, delete and relaunch requests send back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Activation;
using System.ComponentModel.DataAnnotations;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;
using DTSCOMMONPAY;
using XRTLogin;
using System.IO.Compression;
using ZALDALIN;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {

        /// <summary>
        /// Class for FrpSessionConnInfo request input parameters
        /// </summary>
        public partial class FrpSessionConnInfoReq
        {
            /// <summary>
            /// Optional and null by default; StringLength treats null as valid, so it only rejects
            /// values longer than 50 characters.
            /// </summary>
            [DataMember]
            [StringLength(maximumLength: 50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "WORKGROUP", Required = false, Description = "federate workgroup")]
            public string federatewkgrp { set; get; } = null;
            /// <summary>
            /// Determine if the send is to Sage XRT Antifraud «AF» or XRT Bank Signature «FRPSIGN». By default, «AF» is selected.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "AF", "FRPSIGN" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty( Example = "AF", Required = false, Description = "AF : to send file to Antifraud , FRPSIGN : to send file to frpsign")]
            public string send { set; get; } = "AF";
        }

        /// <summary>
        /// Class for FrpSessionConnInfo response output 
        /// </summary>
        public class FrpSessionConnInfoRep
        {
            /// <summary>
            /// Error slot of the reply; the three codes below are plain strings, initially null.
            /// </summary>
            public Erreur error;
            public string sessioncode { get; set; } = null;
            public string connectioncode { get; set; } = null;
            public string afdir { get; set; } = null;
        }

        /// <summary>
        /// Class for PayPostTrnToCtrl response output 
        /// </summary>
        public class PayPostTrnToCtrlRep
        {
            public Erreur error;
            /// <summary>
            /// Job id created by the submission; it is the value later sent as idjob or paysecidjob
            /// by the follow, get, delete and relaunch requests.
            /// </summary>
            public string idjob = null;

        }

        /// <summary>
        /// Class for PayPostTrnToCtrl request input parameters
        /// </summary>
        public class PayPostTrnToCtrlReq
        {
            /// <summary>
            /// RegularExpressionAttribute must match the whole value, so only base64 alphabet
            /// characters and '=' are allowed; it checks the character set only, not the length or
            /// where padding sits. Null or empty passes this check because the regex attribute
            /// skips empty values.
            /// </summary>
            [DataMember]
            [RegularExpression(pattern: "[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "H4sICCcIEVsAC3Z0c19vay5qc29uAI2UX2vCMBTF3wW/Q+nz2PrP1u0t1lYCW3WpgjD2EGuUgE0ljTCRffcl7XRWltrz0kv5nZubkzYno98zDMOcc8xKnAlaMPPF+KjfSp0u1Q01P+6JJM05ioD5cA3BsjxQtgVbwsQIhgoCEwRjNJu5rttkx2QlCt4JhYwKioXsPMNcHBOcV+unYBIZMQJJGN3h1dR4B9fKZTuuN/CD4XOrJywOTHD5WFdLxei/4dUgduskNdepGcgy0RmstxKjwLeVHCX3T56nM57Pzm4CI8LIhmYU82a66QzARIvejBulTTLkZE1/Y2rreOY6tgPb8weTTidRlL6B5XKpRbs2vYQapUNvIKUiDQL/Ir1Pk+nVHwNyNYViBpbUo2XdQcckozneJSvlcbRwVW4IF+GBc8KyY7WBBdIaEJG0BOss3hfwFY6QOhbLfrL8J3uodUZfJDuoYoxF5bZsy3esFgciuKyuFFPeE+k00YJQHhAOi3yP2RGyNc2wDLZaQmtZcHVv3MBn9rsqPvs9WfwAoFfQLuUEAAA=", Required = false, Description = "JSON flow zipped with gzip and base64 encoded")]
            public string file { get; set; } = null;
            /// <summary>
            /// Pattern must cover the whole string: 1 to 50 letters, digits or hyphens, e.g. a
            /// 36-character GUID with hyphens passes, but braces or spaces fail.
            /// </summary>
            [DataMember]
            [RegularExpression(pattern: "[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = false, Description = "It is an guid")]
            public string fileid { get; set; } = null;
            /// <summary>
            /// Required rejects null, empty and whitespace-only strings. \w in .NET also matches
            /// Unicode letters and the underscore, so "SXA_2" passes while "SXA-2" fails on the
            /// hyphen.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(pattern: "\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier")]
            public string origin { get; set; } = null;
            /// <summary>
            /// The execution mode to be processed internally (0) or externally (1)
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Control mode:  0:Internal, 1:External ")]
            public string mode { get; set; } = null;
            /// <summary>
            /// Required and limited to 1 to 50 word characters, so a format code containing a dot
            /// or hyphen is rejected.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(pattern: "\\w{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "JSON", Required = true, Description = "Data format of the file to be checked")]
            public string format { get; set; } = null;
            /// <summary>
            /// Provider that user may choose instead of rule . if it not in list or null it is the rule that determine the provider.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "100" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Provider to be used : 0:Trustpair, 100:SAGE")]
            public string provider { get; set; } = null;
            /// <summary>
            /// It is rule that user may choose instead of mode . if it not a positive integer it is the mode that determine the rule
            /// </summary>
            [DataMember]
            [RegularExpression(pattern: "\\d{1,1}|", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Rule id from Antifraude module that to be used for data control")]
            public string rule { get; set; } = null;
        }

        /// <summary>
        /// Class for FollowCtrlTrn response output 
        /// </summary>
        public class FollowTrnCrtlRep
        {
            /// <summary>
            /// Job id echoed back so the caller can match the reply to its follow request.
            /// </summary>
            public string idjob;
            public Erreur error;
            /// <summary>
            /// Field that carries file content back with the job result; nothing here fixes its
            /// encoding.
            /// </summary>
            public string file;
            public string message;
        }

        /// <summary>
        /// Class for FollowCtrlTrn request input parameters
        /// </summary>
        public class FollowTrnCrtlReq
        {
            /// <summary>
            /// Same whole-string rule as the submission's fileid: 1 to 50 letters, digits or
            /// hyphens, and Required so it cannot be empty.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(pattern: "[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string idjob { get; set; } = null;
            /// <summary>
            /// Unlike the submission's origin, this one is checked only for length (up to 128), so
            /// any characters are accepted here.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(maximumLength: 128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Client identifier", Example = "SXA")]
            public string origin { get; set; } = null;
        }

        #region PaySecGet/List

        /// <summary>
        /// Class for filter
        /// </summary>
        public class PaySecJobListFilter
        {
            /// <summary>
            /// All filter fields are optional strings with no initial value; a null field is left
            /// out by the validators.
            /// </summary>
            [DataMember]
            [RegularExpression(pattern: "[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = false, Description = "Filter by Id Job.", Example = "37166A42-B400-4672-9F4B-54065E3825DC")]
            public string idjob { get; set; }
            /// <summary>
            /// Codes are compared as strings, so "01" or " 1" is rejected even though it reads as
            /// 1.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Filter by Status : 1 for in progress, 2 for Completed with error, 3 for Completed with success.", Example = "1")]
            public string statusjob { get; set; }
            /// <summary>
            /// Seven period codes; any value outside "1" to "7" fails validation.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "filter by creation datetime period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year", Example = "1")]
            public string periodjob { get; set; }
            /// <summary>
            /// Only "1" and "2" are accepted.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Filter by ctrl model : 1 for internal, 2 for external.", Example = "1")]
            public string ctrlmodel { get; set; }
            /// <summary>
            /// The list holds the single code "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Filter by Provider : 1 for Trustpair.", Example = "1")]
            public string provider { get; set; }
        }

        /// <summary>
        /// Class for PaySec response output 
        /// </summary>
        public class PaySecJobListRep
        {
            /// <summary>
            /// Error slot; the page of jobs and the record count follow it.
            /// </summary>
            public Erreur error;
            public List<PaySecJob> paysecjoblist;
            /// <summary>
            /// Count reported separately from the list, so it is not derived from
            /// paysecjoblist.Count.
            /// </summary>
            public int totalRecords;
        }

        /// <summary>
        /// Class for PaySec request input parameters
        /// </summary>
        public class PaySecJobListReq
        {
            /// <summary>
            /// Optional; a null filter passes validation, and because DataAnnotations does not walk
            /// into nested objects on its own, the filter's own rules apply only if they are
            /// validated separately.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public PaySecJobListFilter filter { get; set; }
            /// <summary>
            /// Initial value is "datecrea"; only the three listed column names pass, matched
            /// exactly and case-sensitively.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "idjob", "status", "datecrea" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Sorted column : idjob (default), status, datecrea", Example = "idjob")]
            public string sortedColumn { get; set; } = "datecrea";
            /// <summary>
            /// Initial value "desc"; "ASC" in upper case fails because the list comparison is on
            /// the exact strings.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "asc", "desc" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Sort order : asc, desc (default)", Example = "asc")]
            public string sortOrder { get; set; } = "desc";
            /// <summary>
            /// Range 1 to 1000 inclusive: 0 or 1001 is rejected, and the initial value 1000 sits at
            /// the top of the range.
            /// </summary>
            [DataMember]
            [Range(minimum: 1, maximum: 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Description = "Page size : from 1 to 1000 (default)", Example = "100")]
            public int pageSize { get; set; } = 1000;
            /// <summary>
            /// Range 1 to 100000 inclusive, initial value 1, so a zero or negative page is
            /// rejected.
            /// </summary>
            [DataMember]
            [Range(minimum: 1, maximum: 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Description = "Page number : from 1 (default) to 100000", Example = "1")]
            public int currentPage { get; set; } = 1;
            /// <summary>
            /// Plain bool with no validator; false unless the caller sends true.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Get filters lists : true or false (default)", Example = "false")]
            public bool bGetFiltersList { get; set; }
        }

        #endregion

        #region PaySecGetJsonFlowRequest

        /// <summary>
        /// Class for PaySec response output 
        /// </summary>
        public class PaySecJsonFlowRequestRep
        {
            public Erreur error;
            public string idjob;
            /// <summary>
            /// Stored request flow for the job, carried as a single string.
            /// </summary>
            public string jsonflowreq;
        }

        /// <summary>
        /// Class for PaySec request input parameters
        /// </summary>
        public class PaySecJsonFlowRequestReq
        {
            /// <summary>
            /// Required plus whole-string match of 1 to 50 letters, digits or hyphens.
            /// </summary>
            [Required]
            [DataMember]
            [RegularExpression(pattern: "[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Example = "37166A42-B400-4672-9F4B-54065E3825DC", Description = "Id Job For Payment Check.")]
            public string paysecidjob { get; set; }
        }

        #endregion

        #region PaySecGetJsonFlowResponse

        /// <summary>
        /// Class for PaySec response output 
        /// </summary>
        public class PaySecJsonFlowResponseRep
        {
            public Erreur error;
            public string idjob;
            /// <summary>
            /// Stored response flow for the job, carried as a single string.
            /// </summary>
            public string jsonflowrep;
        }

        /// <summary>
        /// Class for PaySec request input parameters
        /// </summary>
        public class PaySecJsonFlowResponseReq
        {
            /// <summary>
            /// Same id rule as the request-flow query: required, 1 to 50 letters, digits or
            /// hyphens.
            /// </summary>
            [Required]
            [DataMember]
            [RegularExpression(pattern: "[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Example = "37166A42-B400-4672-9F4B-54065E3825DC", Description = "Id Job For Payment Check.")]
            public string paysecidjob { get; set; }
        }

        #endregion

        #region PaySecDelete

        /// <summary>
        /// Class for PaySec response output 
        /// </summary>
        public class PaySecJobDeleteRep
        {
            /// <summary>
            /// The delete reply has only the error slot, with no per-id result.
            /// </summary>
            public Erreur error;
        }
        /// <summary>
        /// Class for PaySec response input parameters
        /// </summary>
        public class PaySecJobDeleteReq
        {
            /// <summary>
            /// Array of job ids; Required rejects a null array but lets an empty one through, while
            /// the DTS attribute takes the same pattern and the number 1000, and its error message
            /// covers both a bad id and too many items.
            /// </summary>
            [Required]
            [DataMember]
            [DTS.EnsureElementRegularExpressionAttribute("[A-Za-z0-9\\-]{1,50}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Pattern = "[A-Za-z0-9\\-]{1,50}", Example = new string[] { "37166A42-B400-4672-9F4B-54065E3825DC", "26297B50-8372-4C94-B0D7-E59BB19790FA" }, Description = "Element id list")]
            public string[] payseclistidjob { get; set; }
        }

        #endregion

        #region PaySecRelaunch

        /// <summary>
        /// Class for PaySec response output 
        /// </summary>
        public class PaySecJobRelaunchRep
        {
            public Erreur error;
            /// <summary>
            /// Id of the job produced by the relaunch, initially null.
            /// </summary>
            public string idjob = null;

        }

        /// <summary>
        /// Class for PaySec request input parameters
        /// </summary>
        public class PaySecJobRelaunchReq
        {
            /// <summary>
            /// Single job id to relaunch; required, 1 to 50 letters, digits or hyphens.
            /// </summary>
            [Required]
            [DataMember]
            [RegularExpression(pattern: "[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Example = "37166A42-B400-4672-9F4B-54065E3825DC", Description = "Id Job For Payment Check.")]
            public string paysecidjob { get; set; }
        }

        #endregion

        #region Workflow

        /// <summary>
        /// Pairs a session code with a connection code and a service string; WorkflowListRep
        /// returns a list of these next to the workflows.
        /// </summary>
        public class SessionConnexion
        {
            public string session;
            public string connexion;
            public string service;
        }

        /// <summary>
        /// Structure d'un workflow.
        /// </summary>
        public class Workflow
        {
            /// <summary>
            /// Workflow id as a string; update, delete, activate and deactivate requests send it
            /// back and require it to be 1 to 16 digits.
            /// </summary>
            public string elmntid;
            public string description;
            /// <summary>
            /// Direction code; the create request limits it to "0" or "1".
            /// </summary>
            public string sens;
            public string format;
            /// <summary>
            /// The flag fields here (ctrlaf, donmod, cancelfileafteraf, cleanfileafteraf) stay
            /// strings, matching the "0"/"1" values accepted by the create and update requests.
            /// </summary>
            public string ctrlaf;
            public string donmod;
            /// <summary>
            /// Post-control choice code; the create request allows "0", "1" or "2", and the three
            /// suite fields below hold its settings.
            /// </summary>
            public string suite;
            public string suitesession;
            public string suiteconnexion;
            public string suitefolder;
            /// <summary>
            /// Unlike the other flags, the active state is a real bool; it is changed through the
            /// activate and deactivate requests, not through create or update.
            /// </summary>
            public bool active;
            public string folder;
            public string cancelfileafteraf;
            public string cleanfileafteraf;
            public string product;
            /// <summary>
            /// Count kept as a string, like the other numeric-looking fields.
            /// </summary>
            public string nbprocs;
        }


        /// <summary>
        /// The list request has no paging or filter fields, only the flag asking for the filter
        /// lists.
        /// </summary>
        public class WorkflowListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Get filters lists : true or false (default)", Example = "false")]
            public bool bGetFiltersList { get; set; }
        }

        public class WorkflowListRep
        {
            public Erreur error;
            /// <summary>
            /// Profile string returned with the list, alongside the workflows and the
            /// session/connection pairs.
            /// </summary>
            public string widgetprofile;
            public List<Workflow> workflows;
            public List<SessionConnexion> sescnx;
        }
        /// <summary>
        /// Class pour une demande de création d'un workflow.
        /// </summary>
        public class WorkflowCreateReq
        {
            /// <summary>
            /// Every field down to suite is Required, so null, empty or whitespace-only values are
            /// rejected; the three suite fields after it are not.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Product alias (SXA, SXBE, X3, ...)", Example = "SXA")]
            public string product { get; set; }

            /// <summary>
            /// Up to 70 characters; the same limit applies on update.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(70, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Description", Example = "SXA")]
            public string description { get; set; }

            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "0 (Emission) or 1 (Reception)", Example = "0")]
            public string sens { get; set; }

            /// <summary>
            /// Format id limited to 25 characters; the create request checks only its length, not
            /// its content.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Format id (VIR_160, E_REL120, ...)", Example = "VIR_160")]
            public string format { get; set; }

            /// <summary>
            /// Base folder up to 512 characters; the content is not checked, so separators and
            /// drive letters pass.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(512, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Base folder", Example = "\\FOLDER1")]
            public string folder { get; set; }

            /// <summary>
            /// The four flags that follow (ctrlaf, cancelfileafteraf, cleanfileafteraf, donmod)
            /// accept only the exact strings "0" or "1".
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "Antifraud control : 0 (false) or 1 (true)", Example = "0")]
            public string ctrlaf { get; set; }

            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "Cancel when AF anomaly : 0 (false) or 1 (true)", Example = "0")]
            public string cancelfileafteraf { get; set; }

            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "Clean when AF anomaly : 0 (false) or 1 (true)", Example = "0")]
            public string cleanfileafteraf { get; set; }

            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "Updatable data : 0 (false) or 1 (true)", Example = "0")]
            public string donmod { get; set; }

            /// <summary>
            /// Accepts "0", "1" or "2"; which of the three suite fields below matters depends on
            /// this code.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "Post-control treatment : 0 (Sage XRT Solution Advanced Signature) , 1 (Folder deposit), 2 (Result availability)", Example = "0")]
            public string suite { get; set; }

            /// <summary>
            /// No Required attribute, so a missing value passes validation even though Swagger
            /// marks it required; only a length above 8 is rejected, e.g. a 9-character session
            /// code.
            /// </summary>
            [DataMember]
            [StringLength(8, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Session code for post-control treatment Sage XRT Solution Advanced Signature", Example = "SESSION")]
            public string suitesession { get; set; }

            /// <summary>
            /// Same rule as suitesession: optional for validation, at most 8 characters.
            /// </summary>
            [DataMember]
            [StringLength(8, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Connexion code for post-control treatment Sage XRT Solution Advanced Signature", Example = "CONNEXION")]
            public string suiteconnexion { get; set; }

            /// <summary>
            /// Optional for validation, at most 25 characters.
            /// </summary>
            [DataMember]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Folder for post-control treatment Folder deposit", Example = "FOLDER")]
            public string suitefolder { get; set; }
        }

        /// <summary>
        /// Class for  creation response output 
        /// </summary>
        public class WorkflowCreateRep
        {
            public Erreur error;
            /// <summary>
            /// Id of the new workflow, returned as a string in the same form the update and list
            /// calls use.
            /// </summary>
            public string elmntid;
        }


        /// <summary>
        /// The update reply carries only the error slot.
        /// </summary>
        public class WorkflowUpdateRep
        {
            public Erreur error;
        }

        /// <summary>
        /// Only elmntid is Required; every other field is optional, and a null field passes its
        /// StringLength or list check.
        /// </summary>
        public class WorkflowUpdateReq
        {
            /// <summary>
            /// Whole-string match of 1 to 16 digits: "12" passes, while "-1", "1a" or a 17-digit
            /// value fail. Note that \d in .NET also matches non-ASCII digits.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(pattern: "[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Description = "Workflow id", Example = "12")]
            public string elmntid { get; set; }

            [DataMember]
            [StringLength(70, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Description", Example = "SXA")]
            public string description { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "0 (Emission) or 1 (Reception)", Example = "0")]
            public string sens { get; set; }

            [DataMember]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Format id (VIR_160, E_REL120, ...)", Example = "VIR_160")]
            public string format { get; set; }

            [DataMember]
            [StringLength(512, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Base folder", Example = "\\FOLDER1")]
            public string folder { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Antifraud control : 0 (false) or 1 (true)", Example = "0")]
            public string ctrlaf { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Cancel when AF anomaly : 0 (false) or 1 (true)", Example = "0")]
            public string cancelfileafteraf { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Clean when AF anomaly : 0 (false) or 1 (true)", Example = "0")]
            public string cleanfileafteraf { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Updatable data : 0 (false) or 1 (true)", Example = "0")]
            public string donmod { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Description = "Post-control treatment : 0 (Add to Signature) , 1 (Folder deposit), 2 (Result availability)", Example = "0")]
            public string suite { get; set; }

            /// <summary>
            /// Swagger marks it required, but with no Required attribute only the 8-character limit
            /// is enforced.
            /// </summary>
            [DataMember]
            [StringLength(8, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Session code for post-control treatment Sage XRT Solution Advanced Signature", Example = "SESSION")]
            public string suitesession { get; set; }

            [DataMember]
            [StringLength(8, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Connexion code for post-control treatment Sage XRT Solution Advanced Signature", Example = "CONNEXION")]
            public string suiteconnexion { get; set; }

            [DataMember]
            [StringLength(25, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Folder for post-control treatment Folder deposit", Example = "FOLDER")]
            public string suitefolder { get; set; }
        }

        /// <summary>
        /// Class for workflow delete response output 
        /// </summary>
        public class WorkflowDeleteRep
        {
            /// <summary>
            /// Ids removed, the id that raised an error, and the ids left in place are kept apart
            /// so a partial batch can be reported.
            /// </summary>
            public List<string> workflowdeletedlist;
            public string workflowinerror;
            public List<string> workflownotdeletedlist;
            public Erreur error;
        }

        /// <summary>
        /// Batch delete by id; Required rejects a null array but not an empty one.
        /// </summary>
        public class WorkflowDeleteReq
        {
            /// <summary>
            /// The DTS attribute gets the 1-to-16-digit pattern and the number 1000; its message
            /// covers a bad id and too many items, e.g. "1" and "2" pass, while "x1" is rejected.
            /// </summary>
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpressionAttribute("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Pattern = "[\\d]{1,16}", Example = new string[] { "1", "2" }, Description = "Workflow id list")]
            public string[] workflowslist { get; set; }
        }

        /// <summary>
        /// Class for workflow activate response output 
        /// </summary>
        public class WorkflowActivateRep
        {
            /// <summary>
            /// Same three-way split as the delete reply: activated, the one in error, and not
            /// activated.
            /// </summary>
            public List<string> workflowactivatedlist;
            public string workflowinerror;
            public List<string> workflownotactivatedlist;
            public Erreur error;
        }

        public class WorkflowActivateReq
        {
            /// <summary>
            /// Same id list rule as delete: each entry 1 to 16 digits, checked with the limit 1000.
            /// </summary>
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpressionAttribute("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Pattern = "[\\d]{1,16}", Example = new string[] { "1", "2" }, Description = "Workflow id list")]
            public string[] workflowslist { get; set; }
        }

        /// <summary>
        /// Class for workflow deactivate response output 
        /// </summary>
        public class WorkflowDeactivateRep
        {
            /// <summary>
            /// Same three-way split as activate, for the deactivated ids.
            /// </summary>
            public List<string> workflowdeactivatedlist;
            public string workflowinerror;
            public List<string> workflownotdeactivatedlist;
            public Erreur error;
        }

        public class WorkflowDeactivateReq
        {
            /// <summary>
            /// Same id list rule as delete and activate.
            /// </summary>
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpressionAttribute("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Pattern = "[\\d]{1,16}", Example = new string[] { "1", "2" }, Description = "Workflow id list")]
            public string[] workflowslist { get; set; }
        }

        #endregion

        #region Controle


        /// <summary>
        /// One name/value pair of a control point's settings; both stay strings.
        /// </summary>
        public class Ctrlpointdata
        {
            public string name;
            public string value;
        }

        /// <summary>
        /// A single step of a control procedure: its task id, a type string and its list of
        /// settings.
        /// </summary>
        public class Ctrlpoint
        {
            public string idtask;
            public string type;
            public List<Ctrlpointdata> data;
        }

        public partial class Ctrlproc
        {
            /// <summary>
            /// Procedure id as a string, like the workflow ids.
            /// </summary>
            public string elmntid;
            public string description;
            /// <summary>
            /// Workflow reference held as a string, with no check on its value here.
            /// </summary>
            public string workflow;
            /// <summary>
            /// File count held as a string, not a number.
            /// </summary>
            public string nbfiles;
            public string continueafter;
            /// <summary>
            /// Active state as a bool, like Workflow.active.
            /// </summary>
            public bool active;
            public string product;
            /// <summary>
            /// Ordered list of the procedure's control points; null until it is set.
            /// </summary>
            public List<Ctrlpoint> ctrlpoints;
        }


        #endregion
    }
}

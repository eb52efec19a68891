using DevTrends.WCFDataAnnotations;
using SELLATOR;
using CYVOVO;
using DALLEMEX;
using static DALLEMEX.DELETESTMT;
using static DALLEMEX.GRPSTMT;
using static DALLEMEX.REPORTSTMT;
using DTSCOMMONPAY;
using ZALDALIN;
using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;
using UMAPILib;
using XRTLogin;

namespace TorsaTo
{
	public partial class BKSTMT : IBKSTMT
	{
		#region RptGenList

		/// <summary>
		/// class for API, response of the API call RptGenList
		/// </summary>
		public class RptGenListRep
		{
			public Erreur error; // error if any

			public List<RptGenList> rptgenlist; // report list of the user

			public int totalRecords; // number of statements for the filter

            public List<string> originlist; // list of origin available
        }

        /// <summary>
        /// class for API, request of the API call RptGenList
        /// </summary>
        public class RptGenListReq
		{
			/// <summary>
			/// Null is allowed, so a request without a filter still lists reports, limited only by
			/// paging.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Required = false, Description = "Data filter")]
			public RptGenListFilter filter { get; set; }

			/// <summary>
			/// An omitted value keeps the default "DESC". Matching is done by EnsureElementInList,
			/// so the exact text, including case, must be in the list.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
			[EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string sortOrder { get; set; } = "DESC";

			/// <summary>
			/// The pageSize and currentPage bounds together cap how far a listing can reach. For
			/// example, 1000 rows per page times 100000 pages gives 100000000 rows.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
			[Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			public int pageSize { get; set; } = 1000;

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "RPTLABEL", Required = false, Description = "Sorted column : RPTORI, RPTLABEL (default), RPTTYPE, RPTSUBTYPE, RPTENDJOB")]
			[EnsureElementInList(new string[] { "RPTORI", "RPTLABEL", "RPTTYPE", "RPTSUBTYPE", "RPTENDJOB" },
				ErrorMessage = "Value for {0} is incorrect.")]
			public string sortedColumn { get; set; } = "RPTLABEL";

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
			[Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			public int currentPage { get; set; } = 1;

			/// <summary>
			/// Count is off by default, so totalRecords in the response stays 0 unless it is asked
			/// for.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
			public bool bGetCount { get; set; }

			/// <summary>
			/// When this is left false, originlist in the response can stay empty.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
			public bool bGetFiltersList { get; set; }
		}

		/// <summary>
		/// class for API, request of the API call RptGenList
		/// define a RptGenList object
		/// </summary>
		public class RptGenListFilter
		{
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "SXA", Required = false, Description = "Origin")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string rptori { get; set; }

			/// <summary>
			/// The type is sent as a string, so "1" is accepted and the number 1 is accepted only
			/// if the serializer turns it into text. Null passes because the filter is optional.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false,
				Description = "Type : 1 for information control report, 2 for detailed information receipt status, 3 for synthetic status of receipt of information, 4 for verification of the perimeter of the accounts")]
			[EnsureElementInList(new string[] { "1", "2", "3", "4" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string rpttype { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false,
				Description = "Subtype : 0 for none, 1 for account statements, 2 for intraday statements, 3 for operation statements, 4 for fee statements, 5 for continuity check, 6 for integrity check, 7 for integrity and continuity check, 8 for status statements")]
			[EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5", "6", "7", "8" },
				ErrorMessage = "Value for {0} is incorrect.")]
			public string rptsubtype { get; set; }

			/// <summary>
			/// The limit of 16 matches the name length in DeleteCreateReq.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "NEW_REPORT", Required = false, Description = "Report label")]
			[StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string rptlabel { get; set; }

			/// <summary>
			/// DataType does not validate anything, so any string passes, including one that is not
			/// a yyyy-MM-dd date. Parsing happens wherever the value is used.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Date to start job process : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string rptendjobbegin { get; set; }

			/// <summary>
			/// DataType applies no check, so this date is not compared with rptendjobbegin; an end
			/// date earlier than the start passes.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Date to end job process : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string rptendjobend { get; set; }
		}
		#endregion

		#region RptGenDelete

		/// <summary>
		/// class for API, response of the API call RptGenDelete
		/// </summary>
		public class RptGenDeleteRep
		{
			public Erreur error; // error if any
		}

		/// <summary>
		/// class for API, request of the API call RptGenDelete
		/// </summary>
		public class RptGenDeleteReq
		{
			/// <summary>
			/// [Required] rejects only a null list; an empty list passes. The elements are not
			/// validated.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "F3DE07D2-88B5-4BF3-B930-79B167A175C4",
				Required = true, Description = "Id Job")]
			[Required]
			public List<string> listrptjob { get; set; }
		}
		#endregion

		#region RptGenGetFile

		/// <summary>
		/// class for API, response of the API call RptGenGetFile
		/// </summary>
		public class RptGenGetFileRep
		{
			public Erreur error; // error if any

			public string rptfile; // report file name
		}

		/// <summary>
		/// class for API, request of the API call RptGenGetFile
		/// </summary>
		public class RptGenGetFileReq
		{
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "F3DE07D2-88B5-4BF3-B930-79B167A175C4",
				Required = true, Description = "Id Job")]
			[Required]
			public string rptjob { get; set; }
		}
		#endregion

		#region GroupList
		/// <summary>
		/// class for API, response of the API call GroupList
		/// </summary>
		public class GroupListRep
		{
			public Erreur error; // error if any

			public List<GrpList> grouplist; // group list of the user

			public int totalRecords; // number of group for the filter
		}

		/// <summary>
		/// class for API, request of the API call GroupList
		/// </summary>
		public class GroupListReq
		{
			/// <summary>
			/// Null is allowed, so omitting the filter lists all groups the user can see.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Required = false, Description = "Data filter")]
			public GroupListFilter filter { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
			[EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string sortOrder { get; set; } = "DESC";

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
			[Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			public int pageSize { get; set; } = 1000;

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GRPNAME", Required = false, Description = "Sorted column : GRPNAME (default), GRPSUBTYPE, GRPDESC, GRPPUBLIC")]
			[EnsureElementInList(new string[] { "GRPNAME", "GRPSUBTYPE", "GRPDESC", "GRPPUBLIC" },
				ErrorMessage = "Value for {0} is incorrect.")]
			public string sortedColumn { get; set; } = "GRPNAME";

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
			[Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			public int currentPage { get; set; } = 1;

			/// <summary>
			/// With counting off, totalRecords in the response stays 0.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
			public bool bGetCount { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
			public bool bGetFiltersList { get; set; }
		}

		/// <summary>
		/// class for API, request of the API call GroupList
		/// define a GroupList object
		/// </summary>
		public class GroupListFilter
		{
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = false, Description = "filter by group type -> 0 : Companies, 1 : Banks, 2 : Accounts")]
			[EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string grptype { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP1", Required = false, Description = "filter by Group Name")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string grpname { get; set; }

			/// <summary>
			/// grppublic and grpprivate are separate flags, so both may be set to 1 in one request.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = false, Description = "filter by public group -> 0 : false, 1 : yes")]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string grppublic { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = false, Description = "filter by private group -> 0 : false, 1 : yes")]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string grpprivate { get; set; }
		}
		#endregion

		#region Widget GroupParam
		public class WidgetGroupParamRep
		{
			public Erreur error; // error if any

			/// <summary>
			/// Initialized to true, so the field reports true unless the service clears it.
			/// </summary>
			public bool copyrights = true;
			/// <summary>
			/// The default profile is sent unless the service overwrites it.
			/// </summary>
			public string widgetprofile = "SELFWORKING";
		}
		#endregion

		#region GroupList GroupData
		public class GroupDataListRep
		{
			public Erreur error; // error if any

			public List<GrpListTypeData> grplisttypedata; // group list type data of the user

			public GrpListTypeDataFilter datafilter; // filter data for lists
		}

		public class GroupDataListReq
		{
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP1", Required = false, Description = "Group Name")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string grpname { get; set; }

			/// <summary>
			/// Null passes, so a request may leave out the type.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = false, Description = "Group type -> 0 : Companies, 1 : Banks, 2 : Accounts")]
			[EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string grptype { get; set; }
		}
		#endregion

		#region GroupCreate
		/// <summary>
		/// class for API, response of the API call GroupCreate
		/// </summary>
		public class GroupCreateRep
		{
			public Erreur error; // error if any
		}

		public class GroupData
		{
			/// <summary>
			/// [Required] together with the list check means an empty string or a wrong case is
			/// rejected. Whether valdata has the matching format is not checked.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "VARCHAR", Required = true, Description = "data type (INTEGER, SHORT, DATETIME, VARCHAR, LONGVARCHAR, FLOAT)")]
			[EnsureElementInList(new string[] { "INTEGER", "SHORT", "DATETIME", "VARCHAR", "LONGVARCHAR", "FLOAT" },
				ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string typedata { get; set; }

			/// <summary>
			/// The value is always text, whatever typedata says; its length is capped at 128.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "SAGE", Required = true, Description = "data value")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[Required]
			public string valdata { get; set; }
		}

		/// <summary>
		/// class for API, request of the API call GroupCreate
		/// </summary>
		public class GroupCreateReq
		{
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP1", Required = true, Description = "Group Name")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[Required]
			public string grpname { get; set; }

			/// <summary>
			/// The documentation lists types 0 and 1, but only "0" is accepted. A request with type
			/// 1 gets a validation error.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = true, Description = "Group type -> 0 : Group For Statement, 1 : Group For Antifraud")]
			[EnsureElementInList(new string[] { "0" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string grptype { get; set; }

			/// <summary>
			/// The subtype codes are the same as grptype in GroupListFilter.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = true, Description = "Group sub type -> 0 : Companies, 1 : Banks, 2 : Accounts")]
			[EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string grpsubtype { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP DESC", Required = false, Description = "Group Description")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string grpdesc { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = true, Description = "0 : private group, 1 : public group")]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string grppublic { get; set; }

			/// <summary>
			/// This list has no attributes, so DataAnnotations does not check a null or empty list,
			/// and it does not descend into the items, so GroupData rules apply only if the items
			/// are validated separately.
			/// </summary>
			public List<GroupData> listgroupdata { get; set; }
		}
		#endregion

		#region GroupUpdate
		/// <summary>
		/// class for API, response of the API call GroupUpdate
		/// </summary>
		public class GroupUpdateRep
		{
			public Erreur error; // error if any
		}

		/// <summary>
		/// class for API, request of the API call GroupUpdate
		/// </summary>
		public class GroupUpdateReq
		{
			/// <summary>
			/// The name identifies the group to update. It has no type or subtype, so those cannot
			/// be changed by this call.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP1", Required = true, Description = "Group Name")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[Required]
			public string grpname { get; set; }

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP DESC", Required = false, Description = "Group Description")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string grpdesc { get; set; }

			/// <summary>
			/// The value is required on every update, so omitting it does not keep the old setting.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "0", Required = true, Description = "0 : private group, 1 : public group")]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string grppublic { get; set; }

			/// <summary>
			/// The same applies as for GroupCreateReq: the list and its items are not validated
			/// through this property.
			/// </summary>
			public List<GroupData> listgroupdata { get; set; }
		}
		#endregion

		#region GroupGetData
		public class GroupGetDataRep
		{
			public Erreur error; // error if any

			public string grpname { get; set; } // name of group
			public string grpsubtype { get; set; } // subtype
			public string grpdesc { get; set; } // descritption
			public string grppublic { get; set; } // public group

			public List<GrpListTypeData> listgroupdata { get; set; }
		}

		/// <summary>
		/// class for API, request of the API call GroupGetData
		/// </summary>
		public class GroupGetDataReq
		{
			/// <summary>
			/// A group is looked up by name alone.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "GROUP1", Required = true, Description = "Group Name")]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[Required]
			public string grpname { get; set; }
		}
		#endregion

		#region GroupDelete

		/// <summary>
		/// class for API, response of the API call GroupDelete
		/// </summary>
		public class GroupDeleteRep
		{
			public Erreur error; // error if any
		}

		/// <summary>
		/// class for API, request of the API call GroupDelete
		/// </summary>
		public class GroupDeleteReq
		{
			/// <summary>
			/// [Required] rejects only a null array; an empty array and null or empty names inside
			/// it pass validation.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = new[] { "GROUP1", "GROUP2" }, Required = true, Description = "Group Name")]
			[Required]
			public string[] listgrpname { get; set; }
		}
		#endregion

		#region GroupImportBatch

		/// <summary>
		/// class for API, response of the API call GroupImportBatch
		/// </summary>
		public class GroupImportBatchRep
		{
			public Erreur error; // error if any
			public string rptfile { get; set; } // file report
		}

		/// <summary>
		/// class for API, request of the API call GroupImportBatch
		/// </summary>
		public class GroupImportBatchReq
		{
			/// <summary>
			/// The pattern checks only the base64 alphabet, not padding position, length or the
			/// gzip content inside. A malformed payload passes validation and fails later, when it
			/// is decoded or decompressed.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "", Required = true, Description = "JSON flow zipped with gzip and base64 encoded")]
			[Required]
			[RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			public string file { get; set; }
		}
		#endregion

		#region DeleteList
		/// <summary>
		/// class for API, request of the API call DeleteListReq
		/// </summary>
		public class DeleteListReq
		{
			/// <summary>
			/// The pattern allows an empty value and only uppercase letters and digits, up to 50
			/// characters. No anchors are written, but RegularExpressionAttribute requires the
			/// whole string to match, so a longer or lowercase value is rejected.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1111122222", Required = false, Description = "Exact or partial account number")]
			[RegularExpression("[A-Z0-9]{0,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			public string accountnumber { get; set; }

			/// <summary>
			/// Required is true only in the documentation. With no [Required] attribute, an omitted
			/// value keeps the default "1", and an explicit null is not rejected.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = true, Description = "Get origin and user list : 0 for no, 1 for yes (default)")]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string getlist { get; set; } = "1";
		}

		/// <summary>
		/// class for API, response of the API call DeleteList
		/// </summary>
		public class DeleteListRep
		{
			public Erreur error; // error if any

			public List<Delete> deletes; // delete list of the user

			/// <summary>
			/// The field has no default here, unlike in WidgetGroupParamRep, so it stays null
			/// unless it is set.
			/// </summary>
			public string widgetprofile;

			public List<string> originlist; // list of origin available

			public List<string> accountlist; // list of account available

			public List<string> userlist; // list of user available

			/// <summary>
			/// The field defaults to true, like in WidgetGroupParamRep.
			/// </summary>
			public bool copyrights = true;
		}
		#endregion

		#region DeleteCreate

		/// <summary>
		/// class for API, response of the API call DeleteCreate
		/// </summary>
		public class DeleteCreateRep
		{
			public Erreur error; // error if any
			/// <summary>
			/// The value is 0 unless the service sets it, for example when creation fails.
			/// </summary>
			public long elmntid; // internal id for new delete
		}

		/// <summary>
		/// class for API, request of the API call DeleteCreate
		/// </summary>
		public partial class DeleteCreateReq
		{
			/// <summary>
			/// Required and at most 128 characters; the list of aliases in the description is only
			/// an example and is not checked.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "SXA", Required = true, Description = "Origin alias (SXA, SXBE, X3, ...)")]
			[Required]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string origin { get; set; }

			/// <summary>
			/// At most 50 characters, shorter than the 128 allowed for the origin.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "XRT", Required = true, Description = "For the user")]
			[Required]
			[StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			public string foruser { get; set; }

			// 201 pour Relevés de comptes, 202 pour Relevés intrajournaliers, 203 pour Notifications, 204 pour statut
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "201", Required = true,
				Description =
					"Type : 201 for Account statements, 202 for Intraday statements, 203 for Notification statements, 204 for Status statements")]
			[EnsureElementInList(new string[] { "201", "202", "203", "204" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string type { get; set; }

			/// <summary>
			/// At most 16 characters, the same as rptlabel in the report filter.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "NEW_REPORT", Required = true, Description = "Report name")]
			[StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[Required]
			public string name { get; set; }

			/// <summary>
			/// At most 80 characters.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "NEW_TITLE", Required = true, Description = "Report title")]
			[StringLength(80, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[Required]
			public string title { get; set; }

			/// <summary>
			/// The accepted values are 0 to 3, but the description documents only 0 and 1. Changing
			/// either list does not change the other.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false,
				Description = "Import period type : 0 for current, 1 for fixed")]
			[EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string imppertyp { get; set; }

			// 1 pour aujourd'hui, 2 pour les 7 derniers jours, 3 les 30 derniers jours, 4 pour les 12 derniers mois
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false,
				Description =
					"Value of the current import period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string curimpperval { get; set; }

			// Date import from
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Date from for fixed import period : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string fiximpdatefrom { get; set; }

			// Date import to
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Date to for fixed import period (excluded) : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string fiximpdateto { get; set; }

			// 1 pour aujourd'hui, 2 pour les 7 derniers jours, 3 les 30 derniers jours, 4 pour les 12 derniers mois
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false,
				Description =
					"Value of the current operation period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string curimppervalope { get; set; }

			// Date operation from
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Date from for fixed operation period : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string fiximpdatefromope { get; set; }

			// Date operation to
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Date to for fixed operation period (excluded) : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string fiximpdatetoope { get; set; }

			/// <summary>
			/// Each element must match [A-Z0-9]{0,50} and the array may hold at most 1000 items;
			/// the pattern allows an empty element, so an empty string passes. Required is set only
			/// for the documentation, with no [Required] attribute, so a null array is not rejected
			/// here.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = new[] { "111112222200000000001", "111112222200000000002" }, Required = true,
				Description = "Local account numbers to control (if allaccounts is 0)", Pattern = "[A-Z0-9]{0,50}")]
			[EnsureElementRegularExpressionAttribute("[A-Z0-9]{0,50}", 1000,
				ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			public string[] accounts { get; set; }

			/// <summary>
			/// [Required] rejects null, and an empty string is also rejected because
			/// AllowEmptyStrings defaults to false; the date format is not checked.
			/// </summary>
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = true, Description = "Date from for execution : yyyy-MM-dd for a date")]
			[Required]
			[DataType(DataType.DateTime)]
			public string execdatefrom { get; set; }

			// fin de planification : 0 pour aucune, 1 pour une date donnee, 2 pour un nombre d'occurences
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = true, Description = "Ending date for execution : 0 for none, 1 for fixed date, 2 for a number of occurrences")]
			[EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string execdateto { get; set; }

			// date de fin yyyy-mm-dd
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Date to for execution : yyyy-MM-dd for a date")]
			[DataType(DataType.DateTime)]
			public string execdatetodate { get; set; }

			// nombre d'occurences
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "100", Required = false, Description = "Number of occurrences for execution")]
			[Range(1, 10000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			public string execdatetonb { get; set; }

			// type de periode : 1 pour jour, 2 pour semaine, 3 pour mois

			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = true, Description = "Period type : 1 for daily, 2 for weekly, 3 for monthly")]
			[EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[Required]
			public string periodtype { get; set; }

			// daily period : every day flag : 0 for every x day(s), 1 for every day
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "1", Required = false, Description = "Daily period flag : 0 for every x day(s), 1 for every day")]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			public string periodday { get; set; }

			// daily period : x pour "every x day(s)"
			[DataMember]
			[SwaggerWcfPropertyAttribute(Example = "100", Required = false, Description = "Daily period : x in every x day(s)")]
			[Range(1, 366, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			public string perioddaynb { get; set; }
		}
		#endregion
	}
}

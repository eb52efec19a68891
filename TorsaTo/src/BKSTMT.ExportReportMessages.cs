/*
 * Declares the request and response messages for scheduling exports, listing, deleting and
 * fetching generated export jobs, and listing, reading and creating reports, all nested in the
 * partial BKSTMT class. Request types carry DataAnnotations and custom validation attributes that
 * bound each input with allowed-value lists, numeric ranges, length caps, and per-item patterns
 * with a count limit. SwaggerWcfProperty metadata documents the same rules for API clients. Most
 * choices travel as numeric strings such as "0" and "1" rather than enums or bools, so every check
 * compares text. Response types are plain classes with public fields, each pairing its results
 * with a BKSTMT.Erreur field.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Net.Mail;
using System.Web;
using System.ServiceModel.Web;
using System.ServiceModel;
using System.ComponentModel.DataAnnotations;
using System.IO.Compression;
using DALLEMEX;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;

namespace TorsaTo
{
	public partial class BKSTMT : IBKSTMT
	{
		public partial class ExportingExportUpdateReq
		{
			/// <summary>
			/// Presets allbanks so that a request built through this constructor covers every bank
			/// unless the caller explicitly sends "0".
			/// </summary>
			public ExportingExportUpdateReq()
			{
				// Stored as the string "1" so it matches one of the exact values the
				// EnsureElementInList check on allbanks accepts.
				allbanks = "1";
			}

			// Accounts
			[DataMember]
			[DTS.EnsureElementRegularExpression(@"[A-Z0-9]{0,50}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[A-Z0-9]{0,50}", Example = new string[] { "111112222200000000001", "111112222200000000002" }, Required = true, Description = "Local account numbers to control/receive (if allaccounts is 0)")]
			public string[] accounts { get; set; }
            
			// Banks
			[DataMember]
			[DTS.EnsureElementRegularExpression(@"[A-Z0-9]{8}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[A-Z0-9]{8}", Example = new string[] { "BARCGB22", "BNPAFRPP" }, Required = false, Description = "BIC Bank (if allbanks is 0)")]
			public string[] banks { get; set; }

			// Fields
			[DataMember]
			[SwaggerWcfProperty(Example = new string[] { "STMT.LOCALACCOUNTID", "NTRY.IDENTRY" }, Required = true, Description = "Fields to export")]
			public string[] fields { get; set; }

			// Execution date
			[DataMember]
			[DataType(DataType.DateTime)]
			[SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for generation : yyyy-MM-dd for a date")]
			public string execdatefrom { get; set; }

			/// <summary>
			/// Chooses how the schedule ends and so which of the next two fields is meaningful: "1"
			/// pairs with execdatetodate, "2" pairs with execdatetonb, and "0" uses neither. Only
			/// those three exact strings are accepted.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Ending date for generation : 0 for none, 1 for fixed date, 2 for a number of occurrences")]
			public string execdateto { get; set; }

			/// <summary>
			/// Like execdatefrom, the DataType attribute only labels the value as a date and does
			/// not reject other text, so the yyyy-MM-dd shape is not enforced by this attribute.
			/// </summary>
			[DataMember]
			[DataType(DataType.DateTime)]
			[SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date to for generation : yyyy-MM-dd for a date")]
			public string execdatetodate { get; set; }

			/// <summary>
			/// RangeAttribute with int bounds converts the string before comparing, so "100" passes
			/// while "0" or "10001" fail. A null or empty value passes, which keeps the count
			/// optional when execdateto is not "2".
			/// </summary>
			[DataMember]
			[Range(1, 10000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "100", Required = false, Description = "Number of occurrences for generation")]
			public string execdatetonb { get; set; }

			// Execution time
			[DataMember]
			[DataType(DataType.Time)]
			[SwaggerWcfProperty(Example = "1", Required = true, Description = "Execution time (13:10:24 for example)")]
			public string exectime { get; set; }

			// Period type
			[DataMember]
			[EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Period type : 1 for daily, 2 for weekly, 3 for monthly")]
			public string periodtype { get; set; }

			/// <summary>
			/// Picks the daily variant when periodtype is "1": "0" repeats every perioddaynb days,
			/// while "1" runs every day and makes perioddaynb irrelevant.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Daily period flag : 0 for every x day(s), 1 for every day")]
			public string periodday { get; set; }

			/// <summary>
			/// Day step bounded 1 to 366, so the widest daily interval is just over a year. For
			/// example, "3" with periodday "0" runs every third day.
			/// </summary>
			[DataMember]
			[Range(1, 366, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "100", Required = false, Description = "Daily period : x in every x day(s)")]
			public string perioddaynb { get; set; }

			/// <summary>
			/// Week step for periodtype "2", bounded 1 to 52. For example, "2" with
			/// periodweekmonday "1" and every other day flag "0" describes every second week on
			/// Monday.
			/// </summary>
			[DataMember]
			[Range(1, 52, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "100", Required = false, Description = "Weekly period : x in every x week(s)")]
			public string periodweeknb { get; set; }

			/// <summary>
			/// The seven weekday flags each take "0" or "1" independently, so one weekly schedule
			/// can name several days, e.g. Monday and Thursday both set to "1".
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On monday for weekly period : 1 true, 0 false")]
			public string periodweekmonday { get; set; }

			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On tuesday for weekly period : 1 true, 0 false")]
			public string periodweektuesday { get; set; }

			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On wednesday for weekly period : 1 true, 0 false")]
			public string periodweekwednesday { get; set; }

			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On thursday for weekly period : 1 true, 0 false")]
			public string periodweekthursday { get; set; }

			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On friday for weekly period : 1 true, 0 false")]
			public string periodweekfriday { get; set; }

			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On saturday for weekly period : 1 true, 0 false")]
			public string periodweeksaturday { get; set; }

			/// <summary>
			/// Last of the seven weekday flags; together they act as a per-day mask read only for
			/// the weekly period type.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "On sunday for weekly period : 1 true, 0 false")]
			public string periodweeksunday { get; set; }

			/// <summary>
			/// Chooses between the two monthly forms for periodtype "3": "0" reads
			/// periodmonthnumday and periodmonthnumnb, while "1" reads periodmonthrankpos,
			/// periodmonthrankday and periodmonthranknb.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period flag : 0 for a day number (on the 2nd), 1 for a specific day (ex. : last friday)")]
			public string periodmonth { get; set; }

			/// <summary>
			/// Day of month from 1 to 31. For example, "2" with periodmonthnumnb "3" means the 2nd
			/// of every third month.
			/// </summary>
			[DataMember]
			[Range(1, 31, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Day number for monthly period")]
			public string periodmonthnumday { get; set; }

			/// <summary>
			/// Month step for the day-number form, bounded 1 to 12, so the longest interval it can
			/// express is yearly.
			/// </summary>
			[DataMember]
			[Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a day number")]
			public string periodmonthnumnb { get; set; }

			/// <summary>
			/// Rank of the weekday within the month, where "5" means the last occurrence rather
			/// than a literal fifth, so it also fits months with only four of that weekday.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day position for monthly period : 1 for first, 2 for second, 3 for third, 4 for fourth, 5 for last")]
			public string periodmonthrankpos { get; set; }

			/// <summary>
			/// Weekday numbering starts at "1" for Monday, unlike .NET DayOfWeek where Sunday is 0.
			/// For example, the last Friday of every second month is periodmonth "1",
			/// periodmonthrankpos "5", periodmonthrankday "5" and periodmonthranknb "2".
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day for monthly period : 1 for monday, 2 for tuesday, ..., 7 for sunday")]
			public string periodmonthrankday { get; set; }

			/// <summary>
			/// Month step for the ranked form, with the same 1 to 12 bounds as periodmonthnumnb.
			/// </summary>
			[DataMember]
			[Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a specific day")]
			public string periodmonthranknb { get; set; }

			/// <summary>
			/// With "1", the constructor default, the banks list is not used per its description;
			/// with "0", the listed BIC codes restrict the export.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing banks : 0 for no, 1 for yes (default)")]
			public string allbanks { get; set; }
		}

		/// <summary>
		/// Response for deleting exports. It has exactly the same fields as the activate and
		/// deactivate responses below, so a client can parse all three the same way.
		/// </summary>
		public class ExportingExportDeleteRep
		{
			public List<string> successlist;
			public string itemerror;
			/// <summary>
			/// Error details use the shared BKSTMT.Erreur type, the same type each response in this
			/// file exposes.
			/// </summary>
			public BKSTMT.Erreur error;
		}

		/// <summary>
		/// Identifies the exports to delete by numeric ids sent as strings.
		/// </summary>
		public class ExportingExportDeleteReq
		{
			/// <summary>
			/// Required rejects only a null array, so an empty array passes it. Each item must fit
			/// 1 to 16 digits, e.g. "42", and the 1000 argument goes with the error text about too
			/// many items. Sixteen digits stay below long.MaxValue, so any accepted id can be
			/// parsed as a long.
			/// </summary>
			[DataMember]
			[Required]
			[DTS.EnsureElementRegularExpression(@"[\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
			public string[] exportslist { get; set; }
		}

		public class ExportingExportActivateRep
		{
			public List<string> successlist;
			public string itemerror;
			public BKSTMT.Erreur error;
		}

		/// <summary>
		/// Activation takes the same id list as deletion, under identical rules.
		/// </summary>
		public class ExportingExportActivateReq
		{
			/// <summary>
			/// Not null, each item 1 to 16 digits, and the same 1000 argument tied to the
			/// item-count error message.
			/// </summary>
			[DataMember]
			[Required]
			[DTS.EnsureElementRegularExpression(@"[\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
			public string[] exportslist { get; set; }
		}

		public class ExportingExportDeactivateRep
		{
			public List<string> successlist;
			public string itemerror;
			public BKSTMT.Erreur error;
		}

		public class ExportingExportDeactivateReq
		{
			/// <summary>
			/// Same id rules as the delete and activate requests, so one client-side check serves
			/// all three.
			/// </summary>
			[DataMember]
			[Required]
			[DTS.EnsureElementRegularExpression(@"[\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
			public string[] exportslist { get; set; }
		}

		/// <summary>
		/// Result of the generated-export list query. The row type comes from EXPORTSTMT, and the
		/// count is an int, so it cannot exceed int.MaxValue.
		/// </summary>
		public class ExpGenListRep
		{
			public BKSTMT.Erreur error;
			public List<EXPORTSTMT.ExpGenList> expgenlist;
			public int totalRecords;
			public List<string> originlist;
		}

		/// <summary>
		/// Request for the generated-export list, combining an optional filter with count,
		/// filter-list, sort and paging options.
		/// </summary>
		public class ExpGenListReq
		{
			/// <summary>
			/// Optional; no attribute rejects a null filter, and each field inside ExpGenListFilter
			/// carries its own checks.
			/// </summary>
			[DataMember]
			[SwaggerWcfProperty(Required = false, Description = "Data filter")]
			public ExpGenListFilter filter { get; set; }

			/// <summary>
			/// Defaults give the first page of up to 1000 rows sorted by EXPLABEL in descending
			/// order. Each default also lies inside its own allowed list or range, so an untouched
			/// request passes validation.
			/// </summary>
			public ExpGenListReq()
			{
				sortedColumn = "EXPLABEL";
				sortOrder = "DESC";
				pageSize = 1000;
				currentPage = 1;
			}

			/// <summary>
			/// A plain bool, so an unset value stays false and no count is requested.
			/// </summary>
			[DataMember]
			[SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
			public bool bGetCount { get; set; }

			[DataMember]
			[SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
			public bool bGetFiltersList { get; set; }

			/// <summary>
			/// Only the five listed column names are accepted, spelled exactly as shown; they are
			/// the upper-case forms of the ExpGenListFilter field names.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "EXPORI", "EXPLABEL", "EXPTYPE", "EXPSUBTYPE", "EXPENDJOB" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "EXPLABEL", Required = false, Description = "Sorted column : EXPORI, EXPLABEL (default), EXPTYPE, EXPSUBTYPE, EXPENDJOB")]
			public string sortedColumn { get; set; }

			/// <summary>
			/// Only "ASC" or "DESC" in upper case pass; "asc" is rejected because the list
			/// comparison is on exact strings.
			/// </summary>
			[DataMember]
			[EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
			public string sortOrder { get; set; }

			/// <summary>
			/// The upper bound equals the constructor default, so the default page size is already
			/// the largest allowed.
			/// </summary>
			[DataMember]
			[Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
			public int pageSize { get; set; }

			/// <summary>
			/// Pages are counted from 1, so a value of 0 fails the range check.
			/// </summary>
			[DataMember]
			[Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
			public int currentPage { get; set; }
		}

		/// <summary>
		/// Filter criteria for the generated-export list. Every field is a string, so a criterion
		/// the client omits arrives as null.
		/// </summary>
		public class ExpGenListFilter
		{
			// Report origin
			[DataMember]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
			public string expori { get; set; }

			// Report type
			[DataMember]
			[EnsureElementInList(new string[] { "101", "102", "103", "104" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "101", Required = false, Description = "Type : 101 for account statement, 102 for status statement, 103 for intraday statements, 104 for notification statements")]
			public string exptype { get; set; }

			// Report subtype
			[DataMember]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = true, Description = "Subtype : 1 for transactions, 2 for balances, 3 for statements, 4 for file, 5 for remitance, 6 for transactions (status), 7 for operation")]
			public string expsubtype { get; set; }

			// Report name
			[DataMember]
			[StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "NEW_REPORT", Required = false, Description = "Report label")]
			public string explabel { get; set; }

			// Execute job date
			[DataMember]
			[DataType(DataType.DateTime)]
			[SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date to start job process : yyyy-MM-dd for a date")]
			public string expendjobbegin { get; set; }

			/// <summary>
			/// Upper end of the job date window paired with expendjobbegin. Like the other DataType
			/// fields here, its format is not checked by that attribute.
			/// </summary>
			[DataMember]
			[DataType(DataType.DateTime)]
			[SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to end job process : yyyy-MM-dd for a date")]
			public string expendjobend { get; set; }
		}

		/// <summary>
		/// Carries only an error, since deleting jobs returns no data.
		/// </summary>
		public class ExpGenDeleteRep
		{
			public BKSTMT.Erreur error;
		}

		public class ExpGenDeleteReq
		{
			/// <summary>
			/// Job ids are GUID-shaped per the example, but no attribute checks their format.
			/// Required rejects only a null list, so an empty list passes.
			/// </summary>
			[DataMember]
			[Required]
			[SwaggerWcfProperty(Example = "F3DE07D2-88B5-4BF3-B930-79B167A175C4", Required = true, Description = "Id Job")]
			public List<string> listexpjob { get; set; }
		}

		// Get generated file
		public class ExpGenGetFileRep
		{
			/// <summary>
			/// Returned with expfile when a single generated job's file is requested.
			/// </summary>
			public BKSTMT.Erreur error;
			public string expfile;
		}

		public class ExpGenGetFileReq
		{
			/// <summary>
			/// A single job id in the same form as the listexpjob entries; Required turns away both
			/// null and an empty string.
			/// </summary>
			[DataMember]
			[Required]
			[SwaggerWcfProperty(Example = "F3DE07D2-88B5-4BF3-B930-79B167A175C4", Required = true, Description = "Id Job")]
			public string expjob { get; set; }
		}

		public class ReportingReportListReq
		{
			/// <summary>
			/// RegularExpressionAttribute must match the whole value, so "1111122222" passes while
			/// "1111-2222" or lowercase letters fail. Null or empty also passes validation.
			/// </summary>
			[DataMember]
			[RegularExpression(@"[A-Z0-9]{0,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			[SwaggerWcfProperty(Example = "1111122222", Required = false, Description = "Exact or partial account number")]
			public string accountnumber { get; set; }

			/// <summary>
			/// Defaults getlist so that a request built through this constructor asks for the
			/// origin and user lists unless the caller sends "0".
			/// </summary>
			public ReportingReportListReq()
			{
				getlist = "1";
			}

			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = true, Description = "Get origin and user list : 0 for no, 1 for yes (default)")]
			public string getlist { get; set; }
		}

		public class ReportingReportListRep
		{
			public BKSTMT.Erreur error;
			public List<REPORTSTMT.Report> reports;
			/// <summary>
			/// Initialized to true for every new response, so code that never assigns it still
			/// reports true.
			/// </summary>
			public bool copyrights = true;
			public string widgetprofile;
			public List<string> originlist;
			public List<string> accountlist;
			public List<string> banklist;
			public List<string> userlist;
		}

		/// <summary>
		/// Carries one report's data as REPORTSTMT.ReportData, along with the same origin, account
		/// and bank lists that the report list response offers.
		/// </summary>
		public class ReportingReportDataRep
		{
			public BKSTMT.Erreur error;
			public REPORTSTMT.ReportData data;
			public List<string> originlist;
			public List<string> accountlist;
			public List<string> banklist;
		}

		public class ReportingReportDataReq
		{
			/// <summary>
			/// Required rejects null or empty values, and the pattern then demands digits for the
			/// whole string. So "12" passes and "12a" fails, and any accepted id fits a long like
			/// ReportingReportCreateRep.elmntid.
			/// </summary>
			[DataMember]
			[Required]
			[RegularExpression(@"[\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = "1", Required = true, Description = "Element id, automatically generated")]
			public string elmntid { get; set; }
		}

		public class ReportingReportForUserListReq
		{
			/// <summary>
			/// StringLength caps the user name at 50 characters, the same limit as foruser in
			/// ReportingReportCreateReq, so a name accepted at creation can be used here.
			/// </summary>
			[DataMember]
			[Required]
			[StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
			public string foruser { get; set; }
		}

		public class ReportingReportForUserListRep
		{
			public BKSTMT.Erreur error;
			public List<string> accountlist;
			public List<string> originlist;
		}

		/// <summary>
		/// Returns the new report's id as a long; requests that refer back to a report send it as a
		/// digit string of up to 16 characters.
		/// </summary>
		public class ReportingReportCreateRep
		{
			public long elmntid;
			public BKSTMT.Erreur error;
		}

		public partial class ReportingReportCreateReq
		{
			/// <summary>
			/// Origin is required and capped at 128 characters, the same cap the expori filter
			/// applies to export lists.
			/// </summary>
			[DataMember]
			[Required]
			[StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin alias (SXA, SXBE, X3, ...)")]
			public string origin { get; set; }

			// User
			[DataMember]
			[Required]
			[StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
			public string foruser { get; set; }

			// Language
			[DataMember]
			[Required]
			[EnsureElementInList(new string[] { "1033", "1034", "1036" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1036", Required = true, Description = "Language (LCID) : 1033 for English, 1034 for Spanish, 1036 for French")]
			public string language { get; set; }

			// Type
			[DataMember]
			[Required]
			[EnsureElementInList(new string[] { "1", "2", "3", "4" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = true, Description = "Type : 1 for information control report, 2 for detailed information receipt status, 3 for synthetic status of receipt of information, 4 for verification of the perimeter of the accounts")]
			public string type { get; set; }

			// Subtype
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5", "6", "7", "8" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = true, Description = "Subtype : 0 for none, 1 for account statements, 2 for intraday statements, 3 for operation statements, 4 for fee statements, 5 for continuity check, 6 for integrity check, 7 for integrity and continuity check, 8 for status statements")]
			public string subtype { get; set; }

			// Name
			[DataMember]
			[Required]
			[StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "NEW_REPORT", Required = true, Description = "Report name")]
			public string name { get; set; }

			// Title
			[DataMember]
			[Required]
			[StringLength(80, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcfProperty(Example = "NEW_TITLE", Required = true, Description = "Report title")]
			public string title { get; set; }

			// Format
			[DataMember]
			[Required]
			[EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = true, Description = "Format : 1 for PDF, 2 for XLS, 3 for HTML")]
			public string format { get; set; }

			// Import period type
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Import period type : 0 for current, 1 for fixed")]
			public string imppertyp { get; set; }

			// Import period current value
			[DataMember]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current import period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			public string curimpperval { get; set; }

			// Import period fixed values
			[DataMember]
			[DataType(DataType.DateTime)]
			[SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed import period : yyyy-MM-dd for a date")]
			public string fiximpdatefrom { get; set; }

			/// <summary>
			/// Per its description the upper bound is excluded, so a range from one day to the next
			/// covers exactly one day. It is read with fiximpdatefrom when imppertyp is "1".
			/// </summary>
			[DataMember]
			[DataType(DataType.DateTime)]
			[SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed import period (excluded) : yyyy-MM-dd for a date")]
			public string fiximpdateto { get; set; }

			// Accounts
			[DataMember]
			[DTS.EnsureElementRegularExpression(@"[A-Z0-9]{0,50}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[A-Z0-9]{0,50}", Example = new string[] { "111112222200000000001", "111112222200000000002" }, Required = true, Description = "Local account numbers to control (if allaccounts is 0)")]
			public string[] accounts { get; set; }
            
			// Banks
			[DataMember]
			[DTS.EnsureElementRegularExpression(@"[A-Z0-9]{8}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcfProperty(Pattern = @"[A-Z0-9]{8}", Example = new string[] { "BARCGB22", "BNPAFRPP" }, Required = false, Description = "BIC Bank (if allbanks is 0)")]
			public string[] banks { get; set; }
			
			// Group by
			[DataMember]
			[EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcfProperty(Example = "1", Required = false, Description = "Group by : 0 for none, 1 for origin, 2 for entity, 3 for BIC bank")]
			public string group { get; set; }
		}
	}
}

/*
 * Defines the request and reply shapes that the BKSTMT service exchanges for setting up statement
 * exports and for saving status options, all nested inside BKSTMT. Each request type states its
 * input rules as attributes: DataAnnotations (Required, RegularExpression, StringLength, Range,
 * DataType) plus EnsureElementInList and DTS.EnsureElementRegularExpression, while
 * SwaggerWcfProperty supplies the example and description for the generated API description. Reply
 * types are plain public fields, each with an error field of type Erreur beside its payload.
 * Almost every value, including numeric codes, flags and dates, travels as a string, so codes such
 * as "101" or "1036" are checked as text against their lists rather than as numbers. The types
 * hold no logic or shared state and only carry data between the service and its callers.
 */
using System;
using System.Web;
using System.ServiceModel;
using System.ServiceModel.Activation;
using DALLEMEX;

namespace TorsaTo
{
	public partial class BKSTMT : IBKSTMT
	{
        /// <summary>
        /// One named setting in a StatusOptionsSaveReq list: name selects which setting the pair is
        /// for, and value carries its content as text.
        /// </summary>
        public class StatusOption
        {
            /// <summary>
            /// name is Required and is checked by EnsureElementInList against eleven keys: FILES
            /// and REMIT each have four (LASTSTATUS, FILBANK, FILPERIODSTATUS, FILSTATUS), while
            /// TRANS has three, lacking LASTSTATUS.
            /// </summary>
            [System.Runtime.Serialization.DataMember]
            [System.ComponentModel.DataAnnotations.Required]
			[EnsureElementInList(new string[] { "FILESLASTSTATUS", "REMITLASTSTATUS", "FILESFILBANK", "FILESFILPERIODSTATUS", "FILESFILSTATUS", "REMITFILBANK", "REMITFILPERIODSTATUS", "REMITFILSTATUS", "TRANSFILBANK", "TRANSFILPERIODSTATUS", "TRANSFILSTATUS" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "0", Required = true, Description = "FILESLASTSTATUS, REMITLASTSTATUS, FILESFILBANK, FILESFILPERIODSTATUS, FILESFILSTATUS, REMITFILBANK, REMITFILPERIODSTATUS, REMITFILSTATUS, TRANSFILBANK, TRANSFILPERIODSTATUS, TRANSFILSTATUS")]
			public string name { get; set; }
			/// <summary>
			/// value is Required, so null, empty or whitespace-only text fails validation; per its
			/// description it is "0" or "1" for on/off options or free text for filter options, and
			/// no attribute checks which form suits which name.
			/// </summary>
			[System.Runtime.Serialization.DataMember]
			[System.ComponentModel.DataAnnotations.Required]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "0", Required = true, Description = "0 for false, 1 for true or a value for filters")]
			public string value { get; set; }
		}

		/// <summary>
		/// Reply to a status-options save; it carries only the error field, so the outcome is read
		/// from that field alone.
		/// </summary>
		public class StatusOptionsSaveRep
		{
			public Erreur error;
		}

		public class StatusOptionsSaveReq
        {
			/// <summary>
			/// options has no Required attribute, so a request may omit it and arrive with a null
			/// list; each StatusOption inside carries its own attributes for name and value.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			public System.Collections.Generic.List<StatusOption> options { set; get; }
		}

		/// <summary>
		/// Filter for listing exports; neither member is Required, so an empty body is a valid
		/// request.
		/// </summary>
		public class ExportingExportListReq
		{
			/// <summary>
			/// RegularExpressionAttribute must match the whole string, so "1111122222" passes while
			/// "11111-22222", lower-case "ab12" or 51 characters fail; null or empty passes because
			/// that attribute skips empty values.
			/// </summary>
			[System.Runtime.Serialization.DataMember]
			[System.ComponentModel.DataAnnotations.RegularExpression("[A-Z0-9]{0,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1111122222", Required = false, Description = "Exact or partial account number")]
			public string accountnumber { get; set; }
			/// <summary>
			/// getlist defaults to "1" when the caller leaves it out, so per its description the
			/// origin and user lists are asked for unless "0" is sent explicitly; other values get
			/// the list error message.
			/// </summary>
			[System.Runtime.Serialization.DataMember]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = true, Description = "Get origin and user list : 0 for no, 1 for yes (default)")]
			public string getlist { get; set; } = "1";
		}

		/// <summary>
		/// Reply to the export list: the matching exports, a widgetprofile text, and origin,
		/// account, bank and user lists returned alongside them.
		/// </summary>
		public class ExportingExportListRep
		{
			public Erreur error;
			/// <summary>
			/// Uses EXPORTSTMT.Export, from the same EXPORTSTMT type whose ExportData fills
			/// ExportingExportDataRep.data.
			/// </summary>
			public System.Collections.Generic.List<EXPORTSTMT.Export> exports;
			public string widgetprofile;
			public System.Collections.Generic.List<string> originlist;
			public System.Collections.Generic.List<string> accountlist;
			public System.Collections.Generic.List<string> banklist;
			public System.Collections.Generic.List<string> userlist;
			public bool copyrights = true;
		}

		/// <summary>
		/// Reply for a single export: its data plus origin, account and bank lists; unlike the list
		/// reply it carries no user list and no widgetprofile.
		/// </summary>
		public class ExportingExportDataRep
		{
			public Erreur error;
			public EXPORTSTMT.ExportData data;
			public System.Collections.Generic.List<string> originlist;
			public System.Collections.Generic.List<string> accountlist;
			public System.Collections.Generic.List<string> banklist;
		}

		public class ExportingExportDataReq
		{
			/// <summary>
			/// elmntid is Required and must be 1 to 16 digits over the whole string: "1" and
			/// "00042" pass, "-5", "1e3" and a 17-digit value fail. Sixteen digits top out at
			/// 9,999,999,999,999,999, below long.MaxValue (9,223,372,036,854,775,807), so any
			/// accepted id fits the long used by ExportingExportCreateRep.elmntid.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.RegularExpression("[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = "1", Required = true, Description = "Element id, automatically generated")]
			public string elmntid { get; set; }
		}

		public class ExportingExportForUserListReq
		{
			/// <summary>
			/// foruser is Required with StringLength(50): "XRT" passes, an empty string fails
			/// Required, and 51 characters fail the length check; there is no minimum beyond being
			/// non-empty.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
			public string foruser { get; set; }
		}

		/// <summary>
		/// Reply listing the accounts and origins for the user named in
		/// ExportingExportForUserListReq, with the usual error field.
		/// </summary>
		public class ExportingExportForUserListRep
		{
			public Erreur error;
			public System.Collections.Generic.List<string> accountlist;
			public System.Collections.Generic.List<string> originlist;
		}

		public class ExportingExportCreateRep
		{
			/// <summary>
			/// The id comes back as a long, while the data and update requests take elmntid as a
			/// digit string, so a client sends this number back as text such as "42".
			/// </summary>
			public long elmntid;
			public Erreur error;
		}

		/// <summary>
		/// Full definition of a new export: identity (origin, foruser, language, type, subtype,
		/// name, title, format), the data window (import or operation-date period), the account and
		/// bank selection, the fields, and a schedule made of a start date, an end rule, an
		/// execution time and a daily, weekly or monthly recurrence. Each attribute checks one
		/// member on its own; none ties a choice such as imppertyp or periodtype to the members
		/// that choice needs.
		/// </summary>
		public class ExportingExportCreateReq
		{
			/// <summary>
			/// origin is Required with at most 128 characters, a wider bound than the 50 allowed
			/// for foruser below.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin alias (SXA, SXBE, X3, ...)")]
			public string origin { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
			public string foruser { get; set; }
			/// <summary>
			/// language is Required and is checked against three LCID codes held as strings:
			/// "1033", "1034" and "1036".
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[EnsureElementInList(new string[] { "1033", "1034", "1036" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1036", Required = true, Description = "Language (LCID) : 1033 for English, 1034 for Spanish, 1036 for French")]
			public string language { get; set; }
			/// <summary>
			/// type is Required; its four codes "101" to "104" are strings, matching how every
			/// other code here is sent.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[EnsureElementInList(new string[] { "101", "102", "103", "104" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "101", Required = true, Description = "Type : 101 for account statement, 102 for status statement, 103 for intraday statements, 104 for notification statements ")]
			public string type { get; set; }
			/// <summary>
			/// subtype is checked against the seven codes "1" to "7" but carries no DataAnnotations
			/// Required attribute.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = true, Description = "Subtype : 1 for transactions, 2 for balances, 3 for statements, 4 for file, 5 for remitance, 6 for transactions (status), 7 for operation")]
			public string subtype { get; set; }
			/// <summary>
			/// name allows up to 16 characters, so "NEW_EXPORT" (10) passes and a 17-character name
			/// fails; title below allows 80.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "NEW_EXPORT", Required = true, Description = "Export name")]
			public string name { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.StringLength(80, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "NEW_TITLE", Required = true, Description = "Export title")]
			public string title { get; set; }
			/// <summary>
			/// format is Required and must be one of "11", "20", "21", "22" or "23" (XML, AFB120,
			/// MT940, CAMT053, AEB43 per its description); a value such as "24" is refused.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[EnsureElementInList(new string[] { "11", "20", "21", "22", "23" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "11", Required = true, Description = "Format : 11 for XML, 20 for AFB120, 21 for MT940, 22 for CAMT053, 23 for AEB43")]
			public string format { get; set; }
			/// <summary>
			/// Per its description, imppertyp selects which period members matter: "0" pairs with
			/// curimpperval, "1" with fiximpdatefrom/fiximpdateto, "2" with curopedateperval, "3"
			/// with fixopedatedatefrom/fixopedatedateto. None of those members is Required, so the
			/// matching one may still be absent.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Import period type : 0 for current import, 1 for fixed import, 2 for current operation date, 3 for fixed operation date")]
			public string imppertyp { get; set; }
			/// <summary>
			/// curimpperval and curopedateperval share the same seven codes: "1" today, "2" last 7
			/// days, "3" last 30 days, "4" last 12 months, "5" this week, "6" this month, "7" this
			/// year.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current import period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			public string curimpperval { get; set; }
			/// <summary>
			/// DataType(DateTime) only labels the kind of value and does no format check, so
			/// "2020-11-19" and "19/11/2020" both pass this attribute; the yyyy-MM-dd shape is
			/// stated only in the description.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed import period : yyyy-MM-dd for a date")]
			public string fiximpdatefrom { get; set; }
			/// <summary>
			/// The upper date is excluded per the description, so a from of "2020-11-19" with a to
			/// of "2020-11-20" covers exactly one day.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed import period (excluded) : yyyy-MM-dd for a date")]
			public string fiximpdateto { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current operation date period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			public string curopedateperval { get; set; }
			/// <summary>
			/// The operation-date pair follows the same rule as the import pair: from included, to
			/// excluded, with no format check from DataType.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed operation date period : yyyy-MM-dd for a date")]
			public string fixopedatedatefrom { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed operation date period (excluded) : yyyy-MM-dd for a date")]
			public string fixopedatedateto { get; set; }
			/// <summary>
			/// onlynotexported accepts "0" or "1" and has no default, so it stays null when the
			/// caller omits it.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Only not exported items : 0 for no, 1 for yes")]
			public string onlynotexported { get; set; }
			/// <summary>
			/// Each element is checked against [A-Z0-9]{0,50}, and per the error message the array
			/// is also limited to 1000 items; the description ties this list to allaccounts being
			/// "0".
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[DTS.EnsureElementRegularExpression("[A-Z0-9]{0,50}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Pattern = "[A-Z0-9]{0,50}", Example = new string[] { "111112222200000000001", "111112222200000000002" }, Required = true, Description = "Local account numbers (if allaccounts is 0)")]
			public string[] accounts { get; set; }
			/// <summary>
			/// The element pattern names 8 upper-case letters or digits, as in "BARCGB22"; like
			/// accounts, the array is limited to 1000 items and the description ties it to allbanks
			/// being "0".
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[DTS.EnsureElementRegularExpression("[A-Z0-9]{8}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Pattern = "[A-Z0-9]{8}", Example = new string[] { "BARCGB22", "BNPAFRPP" }, Required = false, Description = "BIC Bank (if allbanks is 0)")]
			public string[] banks { get; set; }
			/// <summary>
			/// fields carries no validation attribute, so its elements, such as
			/// "STMT.LOCALACCOUNTID", get no format or count check here, and an omitted array
			/// arrives as null.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = new string[] { "STMT.LOCALACCOUNTID", "NTRY.IDENTRY" }, Required = true, Description = "Fields to export")]
			public string[] fields { get; set; }
			/// <summary>
			/// execdatefrom is Required, so it must be non-empty, but as with the other dates
			/// DataType performs no format check.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-19", Required = true, Description = "Date from for generation : yyyy-MM-dd for a date")]
			public string execdatefrom { get; set; }
			/// <summary>
			/// execdateto is a code, not a date: "0" means no end, "1" ends at execdatetodate, "2"
			/// ends after execdatetonb occurrences; neither follow-up member is Required.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = true, Description = "Ending date for generation : 0 for none, 1 for fixed date, 2 for a number of occurrences")]
			public string execdateto { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date to for generation : yyyy-MM-dd for a date")]
			public string execdatetodate { get; set; }
			/// <summary>
			/// Range(1, 10000) on a string converts the text to an integer before comparing, so
			/// "100" passes, "0" and "10001" fail, null or empty passes, and text that cannot be
			/// read as a number, such as "ten", fails.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Range(1, 10000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "100", Required = false, Description = "Number of occurrences for generation")]
			public string execdatetonb { get; set; }
			/// <summary>
			/// exectime is Required; DataType(Time) does no parsing, so any non-empty text passes
			/// and "13:10:24" is only the shape given in the description.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.Time)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = true, Description = "Execution time (13:10:24 for example)")]
			public string exectime { get; set; }
			/// <summary>
			/// periodtype picks the recurrence family: "1" daily uses periodday and perioddaynb,
			/// "2" weekly uses periodweeknb and the seven day flags, "3" monthly uses periodmonth
			/// and the periodmonth* members.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = true, Description = "Period type : 1 for daily, 2 for weekly, 3 for monthly")]
			public string periodtype { get; set; }
			/// <summary>
			/// periodday "1" means every day; "0" means every perioddaynb days, so "0" with
			/// perioddaynb "3" describes every third day.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Daily period flag : 0 for every x day(s), 1 for every day")]
			public string periodday { get; set; }
			/// <summary>
			/// perioddaynb is converted to an integer and must lie in 1 to 366; "367" fails and an
			/// empty value passes.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Range(1, 366, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "100", Required = false, Description = "Daily period : x in every x day(s)")]
			public string perioddaynb { get; set; }
			/// <summary>
			/// periodweeknb must lie in 1 to 52, so "2" means every second week; it combines with
			/// the day flags that follow.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Range(1, 52, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "100", Required = false, Description = "Weekly period : x in every x week(s)")]
			public string periodweeknb { get; set; }
			/// <summary>
			/// Seven independent day flags, Monday to Sunday, each "0" or "1"; no attribute
			/// requires at least one of them to be "1" for a weekly export.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On monday for weekly period : 1 true, 0 false")]
			public string periodweekmonday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On tuesday for weekly period : 1 true, 0 false")]
			public string periodweektuesday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On wednesday for weekly period : 1 true, 0 false")]
			public string periodweekwednesday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On thursday for weekly period : 1 true, 0 false")]
			public string periodweekthursday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On friday for weekly period : 1 true, 0 false")]
			public string periodweekfriday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On saturday for weekly period : 1 true, 0 false")]
			public string periodweeksaturday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "On sunday for weekly period : 1 true, 0 false")]
			public string periodweeksunday { get; set; }
			/// <summary>
			/// periodmonth chooses the monthly form: "0" uses periodmonthnumday with
			/// periodmonthnumnb ("2" and "1" give the 2nd of every month), "1" uses
			/// periodmonthrankpos, periodmonthrankday and periodmonthranknb ("5", "5", "1" give the
			/// last Friday of every month).
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period flag : 0 for a day number (on the 2nd), 1 for a specific day (ex. : last friday)")]
			public string periodmonth { get; set; }
			/// <summary>
			/// The 1 to 31 bound does not compare the day with any month's length, so "31" passes
			/// here.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Range(1, 31, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Day number for monthly period")]
			public string periodmonthnumday { get; set; }
			/// <summary>
			/// periodmonthnumnb and periodmonthranknb both take 1 to 12, the month interval for
			/// their own monthly form.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a day number")]
			public string periodmonthnumnb { get; set; }
			/// <summary>
			/// Position "5" stands for the last occurrence in the month rather than a fifth one,
			/// per the description.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day position for monthly period : 1 for first, 2 for second, 3 for third, 4 for fourth, 5 for last")]
			public string periodmonthrankpos { get; set; }
			/// <summary>
			/// Day codes run from "1" for Monday to "7" for Sunday.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day for monthly period : 1 for monday, 2 for tuesday, ..., 7 for sunday")]
			public string periodmonthrankday { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a specific day")]
			public string periodmonthranknb { get; set; }
			/// <summary>
			/// allaccounts defaults to "1", so all accounts are selected and, per the description,
			/// accounts matters only when "0" is sent explicitly.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing accounts : 0 for no, 1 for yes (default)")]
			public string allaccounts { get; set; } = "1";
			/// <summary>
			/// allbanks likewise defaults to "1"; banks matters only when "0" is sent.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing banks : 0 for no, 1 for yes (default)")]
			public string allbanks { get; set; } = "1";
		}

		/// <summary>
		/// Reply to an update; it carries only the error field.
		/// </summary>
		public class ExportingExportUpdateRep
		{
			public Erreur error;
		}

		public partial class ExportingExportUpdateReq
		{
			/// <summary>
			/// elmntid names the export to change and follows the same Required 1-to-16-digit rule
			/// as ExportingExportDataReq; the members after it keep the create request's value
			/// checks but carry no Required attribute.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.Required]
			[System.ComponentModel.DataAnnotations.RegularExpression("[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = "1", Required = true, Description = "Element id, automatically generated")]
			public string elmntid { get; set; }
			/// <summary>
			/// foruser keeps only the 50-character limit here, so a value left out stays null
			/// instead of failing validation.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
			public string foruser { get; set; }
			/// <summary>
			/// language takes the same three LCID strings as in the create request, without
			/// Required.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1033", "1034", "1036" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1036", Required = true, Description = "Language (LCID) : 1033 for English, 1034 for Spanish, 1036 for French")]
			public string language { get; set; }
			/// <summary>
			/// name and title keep their 16- and 80-character limits but may be omitted.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "NEW_EXPORT", Required = true, Description = "Export name")]
			public string name { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.StringLength(80, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "NEW_TITLE", Required = false, Description = "Export title")]
			public string title { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "11", "20", "21", "22", "23" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "11", Required = true, Description = "Format : 11 for XML, 20 for AFB120, 21 for MT940, 22 for CAMT053, 23 for AEB43")]
			public string format { get; set; }
			/// <summary>
			/// imppertyp and the period members after it use the same codes and excluded upper
			/// dates as in the create request.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Import period type : 0 for current import, 1 for fixed import, 2 for current operation date, 3 for fixed operation date")]
			public string imppertyp { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current import period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			public string curimpperval { get; set; }
			/// <summary>
			/// As in the create request, DataType performs no format check on these dates.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed import period : yyyy-MM-dd for a date")]
			public string fiximpdatefrom { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed import period (excluded) : yyyy-MM-dd for a date")]
			public string fiximpdateto { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current operation date period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
			public string curopedateperval { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed operation date period : yyyy-MM-dd for a date")]
			public string fixopedatedatefrom { get; set; }
			[System.Runtime.Serialization.DataMember()]
			[System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed operation date period (excluded) : yyyy-MM-dd for a date")]
			public string fixopedatedateto { get; set; }
			/// <summary>
			/// onlynotexported accepts "0" or "1" and stays null when omitted.
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "Only not exported items : 0 for no, 1 for yes")]
			public string onlynotexported { get; set; }
			/// <summary>
			/// Unlike the create request, allaccounts has no "1" default here, so a value left out
			/// arrives as null rather than "1".
			/// </summary>
			[System.Runtime.Serialization.DataMember()]
			[EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
			[SwaggerWcf.Attributes.SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing accounts : 0 for no, 1 for yes")]
			public string allaccounts { get; set; }
		}
	}
}

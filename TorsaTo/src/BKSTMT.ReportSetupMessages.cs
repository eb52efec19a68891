/*
 * Defines the request and reply shapes for a WCF service that creates, updates, deletes, activates
 * and deactivates scheduled reports. Each request property is a string or string array with
 * validation attributes: DataAnnotations, custom list and pattern checks, and SwaggerWcfProperty
 * for the documented example and description. A validator can therefore judge every value from its
 * attributes alone. Numeric choices travel as digit strings, such as periodtype "3". Each
 * attribute checks one property by itself, so rules that link fields are not expressed here, such
 * as which period fields go with which periodtype. The reply classes hold plain public fields with
 * no attributes.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Security.Cryptography;
using System.Net.Mail;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Runtime.Serialization;

using UMAPILib;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;
using System.ComponentModel.DataAnnotations;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        #region Classes

        /// <summary>
        /// Reply to an update. It carries only an Erreur, while the delete, activate and deactivate
        /// replies also carry successlist and itemerror.
        /// </summary>
        public class ReportingReportUpdateRep
        {
            public Erreur error;
        }

        public partial class ReportingReportCreateReq
        {
            /// <summary>
            /// The initializer sets "1" whenever the object is built through its constructor, which
            /// matches the default named in the Swagger text. The same field in
            /// ReportingReportUpdateReq has no initializer, so there it starts as null.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing accounts : 0 for no, 1 for yes (default)")]
            public string allaccounts { get; set; } = "1";

            /// <summary>
            /// Same default mechanism as allaccounts: "1" comes from the initializer, not from any
            /// attribute.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing banks : 0 for no, 1 for yes (default)")]
            public string allbanks { get; set; } = "1";

            /// <summary>
            /// Only the four listed strings are accepted. "0" leaves the report without a sub
            /// group, and the property is not marked Required.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sub group by : 0 for none, 1 for origin, 2 for entity, 3 for BIC bank")]
            public string subgroup { get; set; }

            /// <summary>
            /// The three sort keys use the same six-value list and are checked separately. Nothing
            /// here stops two of them from naming the same key, for example sort1 and sort2 both
            /// "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sort 1 : 0 for none, 1 for receipt date, 2 for success, 3 for failed, 4 for received, 5 for not received")]
            public string sort1 { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sort 1 : 0 for none, 1 for receipt date, 2 for success, 3 for failed, 4 for received, 5 for not received")]
            public string sort2 { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sort 1 : 0 for none, 1 for receipt date, 2 for success, 3 for failed, 4 for received, 5 for not received")]
            public string sort3 { get; set; }

            /// <summary>
            /// Required rejects null, empty and whitespace-only strings.
            /// DataType(DataType.DateTime) is only a data-type hint and does not parse the text, so
            /// the yyyy-MM-dd form is not enforced by these attributes.
            /// </summary>
            [DataMember, Required, DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = true, Description = "Date from for generation : yyyy-MM-dd for a date")]
            public string execdatefrom { get; set; }

            /// <summary>
            /// Decides which of the next two properties matters: "1" pairs with execdatetodate and
            /// "2" with execdatetonb. Each is validated alone, so a request with "2" and no
            /// execdatetonb still passes these attributes.
            /// </summary>
            [DataMember, Required]
            [EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Ending date for generation : 0 for none, 1 for fixed date, 2 for a number of occurrences")]
            public string execdateto { get; set; }

            [DataMember, DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date to for generation : yyyy-MM-dd for a date")]
            public string execdatetodate { get; set; }

            /// <summary>
            /// Range with int bounds converts the string to an integer before comparing, so "100"
            /// passes while "0" or "10001" fails. Range treats a null or empty value as valid, so
            /// leaving it out passes.
            /// </summary>
            [DataMember]
            [Range(1, 10000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Number of occurrences for generation")]
            public string execdatetonb { get; set; }

            /// <summary>
            /// Required, and limited to "1", "2" or "3". The chosen type decides which group of
            /// period fields applies: the daily fields for "1", the weekly count and day flags for
            /// "2", and the monthly fields for "3".
            /// </summary>
            [DataMember, Required]
            [EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Period type : 1 for daily, 2 for weekly, 3 for monthly")]
            public string periodtype { get; set; }

            /// <summary>
            /// With "0" the interval is read from perioddaynb. With "1" the report runs every day
            /// and perioddaynb has no role.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Daily period flag : 0 for every x day(s), 1 for every day")]
            public string periodday { get; set; }

            /// <summary>
            /// Checked as an integer from 1 to 366, so "366" passes and "367" fails. An absent
            /// value passes Range.
            /// </summary>
            [DataMember]
            [Range(1, 366, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Daily period : x in every x day(s)")]
            public string perioddaynb { get; set; }

            /// <summary>
            /// Checked as an integer from 1 to 52. For example, "2" means every two weeks, and "53"
            /// fails.
            /// </summary>
            [DataMember]
            [Range(1, 52, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Weekly period : x in every x week(s)")]
            public string periodweeknb { get; set; }

            /// <summary>
            /// The seven weekday flags are independent "0"/"1" strings. No attribute requires at
            /// least one of them to be "1" when periodtype is "2".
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

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "On sunday for weekly period : 1 true, 0 false")]
            public string periodweeksunday { get; set; }

            /// <summary>
            /// Chooses between two monthly sub-modes. "0" uses periodmonthnumday with
            /// periodmonthnumnb; "1" uses periodmonthrankpos, periodmonthrankday and
            /// periodmonthranknb.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period flag : 0 for a day number (on the 2nd), 1 for a specific day (ex. : last friday)")]
            public string periodmonth { get; set; }

            /// <summary>
            /// The 1 to 31 range is checked without reference to any month, so "31" passes even
            /// though some months are shorter. How such a day is placed in a short month is not
            /// decided by this class.
            /// </summary>
            [DataMember]
            [Range(1, 31, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Day number for monthly period")]
            public string periodmonthnumday { get; set; }

            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a day number")]
            public string periodmonthnumnb { get; set; }

            /// <summary>
            /// A list of values, not a range, where "5" stands for last. For example, "last friday"
            /// is rankpos "5" with rankday "5".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day position for monthly period : 1 for first, 2 for second, 3 for third, 4 for fourth, 5 for last")]
            public string periodmonthrankpos { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day for monthly period : 1 for monday, 2 for tuesday, ..., 7 for sunday")]
            public string periodmonthrankday { get; set; }

            /// <summary>
            /// Month interval for the rank sub-mode, from 1 to 12. For example, rankpos "1",
            /// rankday "1" and ranknb "3" describe the first Monday every three months.
            /// </summary>
            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a specific day")]
            public string periodmonthranknb { get; set; }
        }

        /// <summary>
        /// Carries the full set of report settings for an existing element. Only elmntid is
        /// Required and no property has an initializer, so any property the request leaves out
        /// stays null.
        /// </summary>
        public class ReportingReportUpdateReq
        {
            /// <summary>
            /// RegularExpressionAttribute must match the whole string, so ids of 1 to 16 digits
            /// pass while "12a" or a 17-digit id fails. RegularExpressionAttribute lets an empty
            /// value through, so it is Required that rejects a null or empty id.
            /// </summary>
            [DataMember, Required, RegularExpression(@"[\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = "1", Required = true, Description = "Element id, automatically generated")]
            public string elmntid { get; set; }

            /// <summary>
            /// StringLength only bounds the length: null passes, 50 characters pass, and 51
            /// characters fail.
            /// </summary>
            [DataMember, StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "DEMOUSER", Required = true, Description = "For the user")]
            public string foruser { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1033", "1034", "1036" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1036", Required = true, Description = "Language (LCID) : 1033 for English, 1034 for Spanish, 1036 for French")]
            public string language { get; set; }

            /// <summary>
            /// Up to 80 characters. As with foruser, a null title passes StringLength.
            /// </summary>
            [DataMember, StringLength(80, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "NEW_TITLE", Required = false, Description = "Report title")]
            public string title { get; set; }

            /// <summary>
            /// Output format as one of three list strings. It is optional, so null is not rejected
            /// by a Required check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Format : 1 for PDF, 2 for XLS, 3 for HTML")]
            public string format { get; set; }


            /// <summary>
            /// With "0" the import window comes from curimpperval. With "1" it comes from
            /// fiximpdatefrom and fiximpdateto. Each of these is validated on its own.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Import period type : 0 for current, 1 for fixed")]
            public string imppertyp { get; set; }

            /// <summary>
            /// Seven relative import windows keyed "1" to "7", read when imppertyp is "0".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current import period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
            public string curimpperval { get; set; }

            /// <summary>
            /// As with the generation dates, DataType(DateTime) does not parse the text. Neither
            /// the yyyy-MM-dd format nor the order of from and to is enforced here.
            /// </summary>
            [DataMember, DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed import period : yyyy-MM-dd for a date")]
            public string fiximpdatefrom { get; set; }

            [DataMember, DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed import period (excluded) : yyyy-MM-dd for a date")]
            public string fiximpdateto { get; set; }

            /// <summary>
            /// Pairs with accounts: the accounts array matters only when this flag is "0".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing accounts : 0 for no, 1 for yes")]
            public string allaccounts { get; set; }

            /// <summary>
            /// EnsureElementRegularExpression receives a pattern for each value plus the number
            /// 1000. Its message covers either a disallowed value or more items than the maximum.
            /// The pattern allows only uppercase letters and digits, up to 50 of them, which fits
            /// the 21-digit examples.
            /// </summary>
            [DataMember, EnsureElementRegularExpression(@"[A-Z0-9]{0,50}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = @"[A-Z0-9]{0,50}", Example = new string[] { "111112222200000000001", "111112222200000000002" }, Required = true, Description = "Local account numbers to control/receive (if allaccounts is 0)")]
            public string[] accounts { get; set; }

            /// <summary>
            /// Pairs with banks the same way allaccounts pairs with accounts: banks matters only
            /// when this flag is "0".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing banks : 0 for no, 1 for yes")]
            public string allbanks { get; set; }

            /// <summary>
            /// The pattern takes exactly eight uppercase letters or digits for each value, and 1000
            /// is passed with it as for the accounts list.
            /// </summary>
            [DataMember, EnsureElementRegularExpression(@"[A-Z0-9]{8}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = @"[A-Z0-9]{8}", Example = new string[] { "BARCGB22", "BNPAFRPP" }, Required = true, Description = "BIC Bank (if allbanks is 0)")]
            public string[] banks { get; set; }

            /// <summary>
            /// group and subgroup share the same four choices and are checked separately. Both may
            /// therefore name the same key, for example "3" twice.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Group by : 0 for none, 1 for origin, 2 for entity, 3 for BIC bank")]
            public string group { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sub group by : 0 for none, 1 for origin, 2 for entity, 3 for BIC bank")]
            public string subgroup { get; set; }

            /// <summary>
            /// Same six-value list as in the create request, and each sort key is again checked
            /// independently.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sort 1 : 0 for none, 1 for receipt date, 2 for success, 3 for failed, 4 for received, 5 for not received")]
            public string sort1 { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sort 1 : 0 for none, 1 for receipt date, 2 for success, 3 for failed, 4 for received, 5 for not received")]
            public string sort2 { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Sort 1 : 0 for none, 1 for receipt date, 2 for success, 3 for failed, 4 for received, 5 for not received")]
            public string sort3 { get; set; }

            /// <summary>
            /// Unlike in the create request, execdatefrom and execdateto are not Required here, so
            /// an update may leave them null.
            /// </summary>
            [DataMember, DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for generation : yyyy-MM-dd for a date")]
            public string execdatefrom { get; set; }

            /// <summary>
            /// Same end-of-generation choice as in the create request: "1" pairs with
            /// execdatetodate and "2" with execdatetonb. Here the field is optional.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Ending date for generation : 0 for none, 1 for fixed date, 2 for a number of occurrences")]
            public string execdateto { get; set; }

            [DataMember, DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date to for generation : yyyy-MM-dd for a date")]
            public string execdatetodate { get; set; }

            /// <summary>
            /// Integer range 1 to 10000 after conversion from the string. A null value passes.
            /// </summary>
            [DataMember]
            [Range(1, 10000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Number of occurrences for generation")]
            public string execdatetonb { get; set; }

            /// <summary>
            /// Optional here. When present it must be "1", "2" or "3", and the same daily, weekly
            /// and monthly field groups follow from it as in the create request.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Period type : 1 for daily, 2 for weekly, 3 for monthly")]
            public string periodtype { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Daily period flag : 0 for every x day(s), 1 for every day")]
            public string periodday { get; set; }

            [DataMember]
            [Range(1, 366, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Daily period : x in every x day(s)")]
            public string perioddaynb { get; set; }

            [DataMember]
            [Range(1, 52, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Weekly period : x in every x week(s)")]
            public string periodweeknb { get; set; }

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

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "On sunday for weekly period : 1 true, 0 false")]
            public string periodweeksunday { get; set; }

            /// <summary>
            /// Selects the day-number sub-mode ("0") or the ranked-day sub-mode ("1"). The fields
            /// of the unused sub-mode are still validated if sent.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period flag : 0 for a day number (on the 2nd), 1 for a specific day (ex. : last friday)")]
            public string periodmonth { get; set; }

            /// <summary>
            /// Checked from 1 to 31 with no link to the length of any month.
            /// </summary>
            [DataMember]
            [Range(1, 31, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Day number for monthly period")]
            public string periodmonthnumday { get; set; }

            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a day number")]
            public string periodmonthnumnb { get; set; }

            /// <summary>
            /// "5" stands for last rather than a fifth occurrence, so a month that has only four of
            /// a given weekday still has a match.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day position for monthly period : 1 for first, 2 for second, 3 for third, 4 for fourth, 5 for last")]
            public string periodmonthrankpos { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day for monthly period : 1 for monday, 2 for tuesday, ..., 7 for sunday")]
            public string periodmonthrankday { get; set; }

            /// <summary>
            /// Month interval for the ranked-day sub-mode, 1 to 12. It is checked independently of
            /// periodmonthnumnb.
            /// </summary>
            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a specific day")]
            public string periodmonthranknb { get; set; }
        }

        /// <summary>
        /// Delete reply. successlist, itemerror and error are public fields without DataMember. The
        /// activate and deactivate replies repeat this same three-field shape.
        /// </summary>
        public class ReportingReportDeleteRep
        {
            public List<String> successlist;

            public String itemerror;

            public Erreur error;
        }

        /// <summary>
        /// Names the elements a delete request applies to.
        /// </summary>
        public class ReportingReportDeleteReq
        {
            /// <summary>
            /// Required rejects a null array, but RequiredAttribute does not count an empty array
            /// as missing, so an empty list passes that check. Each id uses the same 1-to-16-digit
            /// pattern as elmntid, with 1000 passed alongside it as for the account and bank lists.
            /// </summary>
            [DataMember, Required, EnsureElementRegularExpression(@"[\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
            public string[] reportslist { get; set; }
        }

        /// <summary>
        /// Same successlist, itemerror and error shape as the delete reply.
        /// </summary>
        public class ReportingReportActivateRep
        {
            public List<String> successlist;

            public String itemerror;

            public Erreur error;
        }

        /// <summary>
        /// Same shape and checks as ReportingReportDeleteReq: a Required array of digit ids.
        /// </summary>
        public class ReportingReportActivateReq
        {
            [DataMember, Required, EnsureElementRegularExpression(@"[\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
            public string[] reportslist { get; set; }
        }

        /// <summary>
        /// Same three public fields as the delete and activate replies.
        /// </summary>
        public class ReportingReportDeactivateRep
        {
            public List<String> successlist;

            public String itemerror;

            public Erreur error;
        }

        /// <summary>
        /// Same Required digit-id array as the delete and activate requests.
        /// </summary>
        public class ReportingReportDeactivateReq
        {
            /// <summary>
            /// As in the other id lists, Required rejects a null array but an empty array passes
            /// that check. Each id must be 1 to 16 digits.
            /// </summary>
            [DataMember, Required, EnsureElementRegularExpression(@"[\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = @"[\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
            public string[] reportslist { get; set; }
        }
        #endregion
    }
}

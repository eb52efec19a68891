/*
 * Declares request and reply types whose fields describe a schedule (period type, weekdays,
 * monthly day or rank, execution window) and a selection of accounts or element ids, plus a
 * validation attribute for string arrays. Every rule lives in DataAnnotations attributes
 * (Required, Range, StringLength, RegularExpression, DataType and the list and array checks),
 * which take effect only when some validator reads them. Almost every scalar input is a string, so
 * numbers and flags are checked as text by those attributes rather than by the property type.
 * Reply classes pair an Erreur with result fields such as id lists, account lists or a file
 * reference.
 */
using static DALLEMEX.DELETESTMT;
using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Text.RegularExpressions;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        /**
         ** TOOLS
         ** Functions for general use
         */

        /*
         * Class EnsureElementRegularExpressionAttribute to control inputs which may contain a list of elements
         */
        public class EnsureElementRegularExpressionAttribute : ValidationAttribute
        {
            /// <summary>
            /// Built once per attribute instance from the pattern given to the constructor, then
            /// reused by IsValid for every element of every array checked.
            /// </summary>
            private readonly Regex m_oRegExp;
            /// <summary>
            /// Largest element count accepted; an array of exactly this length still goes on to the
            /// pattern checks.
            /// </summary>
            private readonly int m_iMaxElmnt;

            /// <summary>
            /// A malformed pattern makes the Regex constructor throw ArgumentException as soon as
            /// the attribute object is created.
            /// </summary>
            public EnsureElementRegularExpressionAttribute(string p_strRegExp, int p_iMaxElmnt)
            {
                this.m_oRegExp = new Regex(p_strRegExp);
                this.m_iMaxElmnt = p_iMaxElmnt;
            }

            /// <summary>
            /// A null array counts as valid, so absence has to be caught by a separate Required
            /// attribute, and an empty array passes because the loop never runs. Otherwise the size
            /// cap is tested first, then each element in order, returning false at the first one
            /// that does not match.
            /// </summary>
            public override bool IsValid(object value)
            {
                if (value != null)
                {
                    string[] arrElmnt = (value as string[]);
                    // With a maximum of 1000, an array of 1000 ids proceeds to the pattern checks
                    // while one of 1001 is rejected without looking at any element.
                    if (arrElmnt.Length > m_iMaxElmnt)
                    {
                        return false;
                    }
                    for (int i = 0; i < arrElmnt.Length; i++)
                    {
                        // IsMatch succeeds if the pattern matches anywhere inside the element, so
                        // whole-value checking depends on anchors in the pattern itself: with
                        // [0-9]{1,16} the text "ab12" passes on its substring "12", whereas
                        // \A[0-9]{1,16}\z rejects it.
                        if (m_oRegExp.IsMatch(arrElmnt[i]) == false)
                        {
                            return false;
                        }
                    }
                }

                // Reached for null, for an empty array, and when every element matched.
                return true;
            }
        }

        /******/

        public partial class DeleteCreateReq
        {
            /// <summary>
            /// Range with integer bounds is applied to a string here; null or an empty string
            /// passes, while "53" fails because it lies outside 1 to 52.
            /// </summary>
            [DataMember]
            [Range(1, 52, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Weekly period : x in every x week(s)")]
            public string periodweeknb { get; set; }

            /// <summary>
            /// Each weekday flag is a separate "0"/"1" string checked only against the listed
            /// values, so any combination of days can be set at once.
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
            /// Chooses between the two monthly forms: "0" goes with periodmonthnumday and
            /// periodmonthnumnb, "1" with periodmonthrankpos, periodmonthrankday and
            /// periodmonthranknb. The attributes check each field on its own, not this pairing.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period flag : 0 for a day number (on the 2nd), 1 for a specific day (ex. : last friday)")]
            public string periodmonth { get; set; }

            /// <summary>
            /// Only the numeric range is checked, so "31" passes whatever the length of the month.
            /// </summary>
            [DataMember]
            [Range(1, 31, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Day number for monthly period")]
            public string periodmonthnumday { get; set; }

            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a day number")]
            public string periodmonthnumnb { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day position for monthly period : 1 for first, 2 for second, 3 for third, 4 for fourth, 5 for last")]
            public string periodmonthrankpos { get; set; }

            /// <summary>
            /// Day codes run from "1" for Monday to "7" for Sunday, and anything else, including
            /// "0", fails the list check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day for monthly period : 1 for monday, 2 for tuesday, ..., 7 for sunday")]
            public string periodmonthrankday { get; set; }

            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a specific day")]
            public string periodmonthranknb { get; set; }

            /// <summary>
            /// The initializer means an instance built with new starts with "1" instead of null.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing accounts : 0 for no, 1 for yes (default)")]
            public string allaccounts { get; set; } = "1";
        }

        /// <summary>
        /// Reply holding only an Erreur, so the caller gets the outcome of the update but no data
        /// back.
        /// </summary>
        public class DeleteUpdateRep
        {
            public Erreur error;
        }

        public class DeleteUpdateReq
        {
            /// <summary>
            /// RegularExpressionAttribute requires the match to cover the whole value, so "123"
            /// passes while "12a" or a 17-digit id fails; Required rejects null or empty text
            /// first.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = "1", Required = true, Description = "Element id, automatically generated")]
            public string elmntid { get; set; }

            /// <summary>
            /// Only the length is validated here: null passes StringLength, and a 51-character
            /// value fails.
            /// </summary>
            [DataMember]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
            public string foruser { get; set; }

            [DataMember]
            [StringLength(80, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "NEW_TITLE", Required = false, Description = "Report title")]
            public string title { get; set; }

            /// <summary>
            /// Picks which import-period fields apply: "0" pairs with curimpperval and "1" with
            /// fiximpdatefrom and fiximpdateto.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Import period type : 0 for current, 1 for fixed")]
            public string imppertyp { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current import period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
            public string curimpperval { get; set; }

            /// <summary>
            /// DataType only labels the field for metadata and does not parse the text, so a value
            /// not in yyyy-MM-dd form is not rejected by this attribute.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed import period : yyyy-MM-dd for a date")]
            public string fiximpdatefrom { get; set; }

            /// <summary>
            /// The to-date is exclusive, so a range from one day to the next covers a single day.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed import period (excluded) : yyyy-MM-dd for a date")]
            public string fiximpdateto { get; set; }

            /// <summary>
            /// Operation-period counterpart of curimpperval, using the same seven preset codes and
            /// the same list check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Value of the current operation period : 1 for today, 2 for the last 7 days, 3 for the last 30 days, 4 for the 12 last months, 5 for this week, 6 for this month, 7 for this year ")]
            public string curimppervalope { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for fixed operation period : yyyy-MM-dd for a date")]
            public string fiximpdatefromope { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Date to for fixed operation period (excluded) : yyyy-MM-dd for a date")]
            public string fiximpdatetoope { get; set; }

            /// <summary>
            /// Unlike DeleteCreateReq.allaccounts, this property has no initializer and stays null
            /// unless it is set.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "All the existing accounts : 0 for no, 1 for yes")]
            public string allaccounts { get; set; }

            /// <summary>
            /// Validated by the attribute reached through DTS, not by the nested
            /// EnsureElementRegularExpressionAttribute above; its description ties it to
            /// allaccounts being "0".
            /// </summary>
            [DataMember]
            [DTS.EnsureElementRegularExpression("[A-Z0-9]{0,50}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[A-Z0-9]{0,50}", Example = new string[] { "111112222200000000001", "111112222200000000002" }, Required = true, Description = "Local account numbers to control/receive (if allaccounts is 0)")]
            public string[] accounts { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date from for execution : yyyy-MM-dd for a date")]
            public string execdatefrom { get; set; }

            /// <summary>
            /// Chooses how execution ends: "1" goes with execdatetodate, "2" with execdatetonb, and
            /// "0" needs neither.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Ending date for execution : 0 for none, 1 for fixed date, 2 for a number of occurrences")]
            public string execdateto { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Date to for execution : yyyy-MM-dd for a date")]
            public string execdatetodate { get; set; }

            /// <summary>
            /// Occurrence counts from "1" to "10000" pass; "0" or "10001" fail, and null or empty
            /// passes.
            /// </summary>
            [DataMember]
            [Range(1, 10000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Number of occurrences for execution")]
            public string execdatetonb { get; set; }

            /// <summary>
            /// Picks which group applies: "1" the periodday fields, "2" the periodweek fields, "3"
            /// the periodmonth fields.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Period type : 1 for daily, 2 for weekly, 3 for monthly")]
            public string periodtype { get; set; }

            /// <summary>
            /// "0" means perioddaynb gives the interval; "1" means every day, so perioddaynb is not
            /// needed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Daily period flag : 0 for every x day(s), 1 for every day")]
            public string periodday { get; set; }

            /// <summary>
            /// Intervals up to 366 days are accepted, so "366" passes and "367" fails.
            /// </summary>
            [DataMember]
            [Range(1, 366, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Daily period : x in every x day(s)")]
            public string perioddaynb { get; set; }

            /// <summary>
            /// The weekly and monthly fields from here on repeat DeleteCreateReq's with identical
            /// attributes, so a rule changed in one class has to be changed in the other to keep
            /// both requests consistent.
            /// </summary>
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

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period flag : 0 for a day number (on the 2nd), 1 for a specific day (ex. : last friday)")]
            public string periodmonth { get; set; }

            [DataMember]
            [Range(1, 31, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Day number for monthly period")]
            public string periodmonthnumday { get; set; }

            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a day number")]
            public string periodmonthnumnb { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day position for monthly period : 1 for first, 2 for second, 3 for third, 4 for fourth, 5 for last")]
            public string periodmonthrankpos { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3", "4", "5", "6", "7" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Specific day for monthly period : 1 for monday, 2 for tuesday, ..., 7 for sunday")]
            public string periodmonthrankday { get; set; }

            [DataMember]
            [Range(1, 12, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Monthly period : x in every x month(s) with a specific day")]
            public string periodmonthranknb { get; set; }
        }

        public class DeleteForUserListReq
        {
            /// <summary>
            /// Here Required is added, so null or empty text fails, and more than 50 characters
            /// fails StringLength.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XRT", Required = true, Description = "For the user")]
            public string foruser { get; set; }
        }

        /// <summary>
        /// Reply carrying the account and origin string lists for the requested user, beside the
        /// Erreur.
        /// </summary>
        public class DeleteForUserListRep
        {
            public Erreur error;
            public List<string> accountlist;
            public List<string> originlist;
        }

        /// <summary>
        /// Same two lists as DeleteForUserListRep plus a DeleteData record for the requested
        /// element.
        /// </summary>
        public class DeleteDataRep
        {
            public Erreur error;
            public DeleteData data;
            public List<string> originlist;
            public List<string> accountlist;
        }

        public class DeleteDataReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[\\d]{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = "1", Required = true, Description = "Element id, automatically generated")]
            public string elmntid { get; set; }
        }

        /// <summary>
        /// Batch reply: successlist holds ids as strings and itemerror a single string, alongside
        /// the overall Erreur.
        /// </summary>
        public class DeleteDelRep
        {
            public List<string> successlist;
            public string itemerror;
            public Erreur error;
        }

        public class DeleteDelReq
        {
            /// <summary>
            /// Up to 1000 ids; this pattern is passed to the DTS attribute without the \A and \z
            /// anchors used in PublishingPdfReq.
            /// </summary>
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpression("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
            public string[] deleteslist { get; set; }
        }

        /// <summary>
        /// Same shape as DeleteDelRep, for the activate call.
        /// </summary>
        public class DeleteActivateRep
        {
            public List<string> successlist;
            public string itemerror;
            public Erreur error;
        }

        public class DeleteActivateReq
        {
            /// <summary>
            /// Same id-list rules as DeleteDelReq.deleteslist.
            /// </summary>
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpression("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
            public string[] deleteslist { get; set; }
        }

        /// <summary>
        /// Same shape as DeleteDelRep, for the deactivate call.
        /// </summary>
        public class DeleteDeactivateRep
        {
            public List<string> successlist;
            public string itemerror;
            public Erreur error;
        }

        public class DeleteDeactivateReq
        {
            /// <summary>
            /// Same id-list rules as DeleteDelReq.deleteslist.
            /// </summary>
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpression("[\\d]{1,16}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new string[] { "1", "2" }, Required = true, Description = "Element id list")]
            public string[] deleteslist { get; set; }
        }

        /// <summary>
        /// pdffile and pdfref are plain strings, returned with the Erreur.
        /// </summary>
        public class PublishingPdfRep
        {
            public Erreur error;
            public string pdffile;
            public string pdfref;
        }

        public class PublishingPdfReq
        {
            /// <summary>
            /// This uses the attribute defined above. More than 1000 ids fail, and each id is
            /// checked whole against [0-9]{1,16} (the pattern is anchored).
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementRegularExpression("\\A[0-9]{1,16}\\z", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[\\d]{1,16}", Example = new string[] { "101", "250" }, Required = true, Description = "Element Id List")]
            public string[] listelement { get; set; }

            /// <summary>
            /// Must be exactly one of the five listed strings; Required also rejects null and empty
            /// text.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "TRNACCOUNT", "STMTACCOUNT", "TRNINTRADAY", "TRNOPE", "STMTOPE" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "TRNACCOUNT", Required = true, Description = "type of data : TRNACCOUNT, STMTACCOUNT, TRNINTRADAY, TRNOPE, STMTOPE")]
            public string type { get; set; }
        }

        public class AuditOptionsGetRep
        {
            public Erreur error;
            /// <summary>
            /// Starts true for any instance created with new.
            /// </summary>
            public bool copyrights = true;
        }
    }
}

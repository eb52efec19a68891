/*
 * Exposes a per-call WCF REST service for managing transcoding tables and their correspondances,
 * which map an input value to an output value, with XML import and export of whole tables. Each
 * request gets a fresh instance whose constructor reads user, workgroup and session headers, loads
 * that user through the UMAPI user classes and verifies the web session, answering 403 on any
 * failure. Every operation then follows the same path. It checks the user's right for that
 * function, opens a CTranscodage object on the user's active connection, applies the four-eyes
 * check where it is used, and calls the matching CTranscodage method. It wraps the outcome in a
 * result object whose Erreur holds 0, a right code, 100 or an exception HResult. Nested request
 * classes carry data annotations, some defined here, and lists of columns travel to CTranscodage
 * as strings joined with '¨'.
 */
using System;
using System.Xml;
using System.Text;
using System.Net;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using TranscodageLib;
using UMAPILib;

using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;
using System.Globalization;
using System.Web.Script.Serialization;

namespace Sage.SCPSServer
{
    /// <summary>
    /// ValidateDataAnnotationsBehavior checks the request objects' annotations before an operation
    /// body runs. PerCall gives every request its own instance, so the per-user fields below belong
    /// to one request, while the static Debug flag is shared by all instances.
    /// </summary>
    [ValidateDataAnnotationsBehavior]
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/Transco")]
    public class Transco : ITransco
    {
        /*** Custom Attributes ***/
        /* Correction extention max size (EnsureElementSizeAttribute) */
        public class EnsureElementMaxSizeAttribute : ValidationAttribute
        {
            /// <summary>
            /// Upper bound on each string's length, also passed as {1} to the error message
            /// template.
            /// </summary>
            private readonly int _maxSize;

            public EnsureElementMaxSizeAttribute(int maxSize)
            {
                _maxSize = maxSize;
            }

            /// <summary>
            /// Accepts only a non-empty List&lt;string&gt; whose every element has 1 to _maxSize
            /// characters. With 20, ["RIBs","BIC"] passes while [] or [""] fails. Null fails too,
            /// so the attribute also acts as a presence check.
            /// </summary>
            public override bool IsValid(object value)
            {
                if (value == null) return false;

                List<string> p_oStrings = value as List<string>;

                if (p_oStrings.Count ==  0) return false;

                for (int i = 0; i < p_oStrings.Count; i++)
                {
                    // One empty or over-long element rejects the whole list, so no part of the
                    // request is processed.
                    if (p_oStrings[i].Length == 0 || p_oStrings[i].Length > _maxSize) return false;
                }

                return true;
            }

            public override string FormatErrorMessage(string name)
            {
                // Templates use {0} for the property name and {1} for the maximum, for example
                // 'tableslist' and 20.
                return string.Format(CultureInfo.CurrentCulture, ErrorMessageString, name, _maxSize);
            }
        }

        /* Check an element value is in a list */
        public class EnsureElementInListAttribute : ValidationAttribute
        {
            /// <summary>
            /// Allowed values, compared with the upper-cased string form of the value, so an entry
            /// containing lower-case letters can never match.
            /// </summary>
            private readonly string[] _list;
            /// <summary>
            /// When false, a null value is accepted instead of rejected.
            /// </summary>
            private readonly bool _bRequired;

            public EnsureElementInListAttribute(string[] list, bool bRequired = true)
            {
                _bRequired = bRequired;
                _list = list;
            }

            /// <summary>
            /// Value types arrive boxed and never null. For the int inout properties, the default
            /// -1 becomes "-1", which is not in {"0","1"} and fails, so a client must send inout
            /// explicitly as 0 or 1.
            /// </summary>
            public override bool IsValid(object value)
            {
                /* For input only correcion be careful about regexp as validation attribute */
                if (value == null)
                    return !_bRequired;

                /* Also works for integer */
                return Array.Exists(_list, s => s.Equals(value.ToString().ToUpper()));
            }
        }

        /*** Attributes ***/

         
        public class Erreur
        {
            /// <summary>
            /// Zero on success. Otherwise it holds the right code from the constants below, the
            /// four-eyes code 100, or the HResult of the exception caught by the operation.
            /// </summary>
            public int number;
            /// <summary>
            /// Empty on success. Otherwise it holds the permission message, the four-eyes message
            /// or the exception message.
            /// </summary>
            public string description = "";
        }

        /*** TABLES ***/

        public class Table
        {
            /// <summary>
            /// Filled by JavaScriptSerializer from the items of the JSON that
            /// CTranscodage.TableList returns, so these field names are matched against that JSON's
            /// keys.
            /// </summary>
            public int id;
            public string name;
            public string description;
            public int input;
            public int output;
            public string lastactionuser;
        }

        public class ListTables
        {
            /// <summary>
            /// Matches the JSON object with a list property returned by TableList; when that
            /// property is absent the field stays null.
            /// </summary>
            public List<Table> list;
        }

        /* table.list */

        public class RetourTableList
        {
            public Erreur error;
            /// <summary>
            /// Left null when the permission check stops the call or an exception occurs.
            /// </summary>
            public List<Table> tables;
        }


        /* table.delete*/ 

        public class DataTableDelete
        {
            /// <summary>
            /// Every table name must have 1 to 20 characters, and one bad name rejects the request
            /// before any table is deleted.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementMaxSize(_LEN_NAME_, ErrorMessage = "The elements of '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Tables list", Example = new[] { "RIBs", "BIC" })]
            public List<string> tableslist { get; set; }
        }


        /// <summary>
        /// A four-eyes error in this result does not mean nothing was deleted, since TableDelete
        /// keeps going past blocked tables.
        /// </summary>
        public class RetourTableDelete
        {
            public Erreur error;
        }

        /* table.columns (Import edit) */

        public class DataTableColumns
        {
            /// <summary>
            /// The named table's column definitions come back as CTranscodage's raw string and are
            /// not parsed by TableColumns.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "RIBs")]
            public string tablename { get; set; }

        }

        public class RetourTableColumns
        {
            public Erreur error;

            /// <summary>
            /// Raw string from CTranscodage.TableColumns, passed to the client unchanged;
            /// FileExport reads the same kind of string as JSON with a list of Column.
            /// </summary>
            public string columns;

        }

        /* table.update */

        public class ColumnNew
        {
            /// <summary>
            /// Joined with '¨' before reaching CTranscodage, so that character acts as the
            /// separator between names in the joined string.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Column name", Example = "ACCOUNT")]
            public string name { get; set; }

            /// <summary>
            /// Must be sent as 0 or 1, because the -1 default fails EnsureElementInList and rejects
            /// the request.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, true, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "1 for Input, 0 for Output", Example = "0")]
            public int inout { get; set; } = -1; // simulate no position
        }

        public class ColumnOld
        {
            /// <summary>
            /// Becomes the new column name when renaming; for columns to delete only the id is
            /// sent, though validation still requires a name.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Column name", Example = "ACCOUNT")]
            public string name { get; set; }

            /// <summary>
            /// RegularExpressionAttribute tests the whole string form of the value, so the -1
            /// default ("-1") fails and a non-negative position of 1 to 10 digits is required.
            /// </summary>
            [DataMember]
            [RegularExpression(@"\d{1,10}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Description = "Column position (from 1)", Example = "2")]
            public int id { get; set; } = -1; // simulate no position
        
            /// <summary>
            /// Validated like ColumnNew.inout, but TableUpdate forwards only ids and names for
            /// renamed and deleted columns.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, true, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Description = "1 for Input, 0 for Output", Example = "0")]
            public int inout { get; set; } = -1; // simulate no position

        }

        /// <summary>
        /// Checks a List&lt;Column&gt;. A null or empty list passes, and each name must have 1 to
        /// _maxSize characters; with 20, a 21-character name fails.
        /// </summary>
        public class EnsureElementColumnAttribute : ValidationAttribute
        {
            private readonly int _maxSize;

            public EnsureElementColumnAttribute(int maxSize)
            {
                _maxSize = maxSize;
            }

            public override bool IsValid(object value)
            {
                List<Column> p_oStrings = value as List<Column>;

                /* The list can be empty for update => columns can have not changed*/
                if (p_oStrings != null)
                {
                    for (int i = 0; i < p_oStrings.Count; i++)
                    {
                        if (p_oStrings[i].name.Length == 0 || p_oStrings[i].name.Length > _maxSize) return false;
                    }
                }

                return true;
            }

            /// <summary>
            /// Uses the same {0} name and {1} maximum layout as EnsureElementMaxSizeAttribute.
            /// </summary>
            public override string FormatErrorMessage(string name)
            {
                return string.Format(CultureInfo.CurrentCulture, ErrorMessageString, name, _maxSize);
            }
        }

        public class DataTableUpdate
        {
            /// <summary>
            /// Identifies the stored table and is also the key used by the four-eyes check in
            /// TableUpdate.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Previous table name", Example = "RIBs")]
            public string previousname { get; set; }
            /// <summary>
            /// Sent to CTranscodage.TableUpdate as the new name, next to previousname.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "New table name", Example = "RIBS")]
            public string name { get; set; }
            /// <summary>
            /// Optional: StringLengthAttribute lets null through and only caps the length at 50
            /// characters.
            /// </summary>
            [DataMember]
            [StringLength(_LEN_DESCRIPTION_, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Table description", Example = "RIBs DESCRIPTION")]
            public string description { get; set; }
            /// <summary>
            /// Each of the three column lists is optional, and TableUpdate turns a null list into
            /// an empty joined string.
            /// </summary>
            [DataMember]
            public List<ColumnNew> columnstoadd { get; set; }
            /// <summary>
            /// Each id and name here feeds the parallel rename strings.
            /// </summary>
            [DataMember]
            public List<ColumnOld> columnstoupd { get; set; }
            /// <summary>
            /// Only the ids of these columns are sent for deletion.
            /// </summary>
            [DataMember]
            public List<ColumnOld> columnstodel { get; set; }
        }

        /// <summary>
        /// Also returned by TableCreate, where success is again error number 0.
        /// </summary>
        public class RetourTableUpdate
        {
            public Erreur error;
        }

        /* table.create */

        public class DataTableCreate
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "RIBS")]
            public string name { get; set; }
            /// <summary>
            /// Defaults to an empty string when the client omits it.
            /// </summary>
            [DataMember]
            [StringLength(_LEN_DESCRIPTION_, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Table description", Example = "RIBs DESCRIPTION")]
            public string description { get; set; } = "";
            /// <summary>
            /// Required rejects only a missing list; an empty list still passes and yields empty
            /// joined strings.
            /// </summary>
            [DataMember]
            [Required]
            public List<ColumnNew> columnstoadd { get; set; }
        }

        /* CORRESPONDANCES */

        public class Correspondance
        {
            /// <summary>
            /// Filled from CorrespondanceList JSON in FileExport, where input and output become the
            /// in and out attributes of each exported value element.
            /// </summary>
            public string input;
            public string output;
            public string lastactionuser;
        }

        /* correspondance.list */

        public class DataCorrespondanceList
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "RIBs")]
            public string tablename { get; set; }

        }
        public class RetourCorrespondanceList
        {
            public Erreur error;
            /// <summary>
            /// Both strings are CTranscodage's raw results, returned unparsed so the client can
            /// show the table's columns next to its correspondances.
            /// </summary>
            public string columns;
            public string correspondances;
        }

        /* correspondance.translate */

        public class CorrespondanceTranslateRep
        {
            public Erreur error;
            /// <summary>
            /// Result of CTranscodage.translate for the requested input; it stays null when the
            /// call fails.
            /// </summary>
            public string outvalue;
        }

        public class CorrespondanceTranslateReq
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "RIBs")]
            public string tablename { get; set; }

            /// <summary>
            /// Passed unchanged to CTranscodage.translate, with a limit of 1 to 255 characters.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_INPUT_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Correspondance values (input) list", Example = "BK1|AG1|005")]
            public string invalue { get; set; }
        }


        /* correspondance.delete */

        public class DataCorrespondanceDelete
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "RIBs")]
            public string tablename { get; set; }
            /// <summary>
            /// Each input value must have 1 to 255 characters; CorrespondanceDelete removes them
            /// one by one.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementMaxSize(_LEN_INPUT_, ErrorMessage = "The elements of '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Correspondance values (input) list", Example = new[] { "BK1 | AG1 | 005" })]
            public List<string> correspondanceslist { get; set; }
        }

        public class RetourCorrespondanceDelete
        {
            public Erreur error;
        }

        /* Correspondance.update */

        public class DataCorrespondanceUpdate
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "BIC")]
            public string tablename { get; set; }
            /// <summary>
            /// Locates the existing correspondance and is the key checked by the four-eyes rule.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_INPUT_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Previous correspondance value (input)", Example = "BK1 | AG1 | 005")]
            public string oldinput { get; set; }
            /// <summary>
            /// Replacement input; sending the same value as oldinput changes only the output.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_INPUT_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "New correspondance value (input)", Example = "BK1 | AG1 | 006")]
            public string input { get; set; }
            /// <summary>
            /// Optional and capped at 2000 characters, since StringLength accepts null.
            /// </summary>
            [DataMember]
            [StringLength(_LEN_OUTPUT_, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "New correspondance value (output)", Example = "BICXXXXXXXX")]
            public string output { get; set; }

        }

        public class RetourCorrespondanceUpdate
        {
            public Erreur error;
        }

        /* Correspondance.duplicate */

        /* Correction extention max size (EnsureElementMaxSizeAttribute) */
        public class EnsureElementSizeAttribute : ValidationAttribute
        {
            /// <summary>
            /// Bounds on each inner array's length, shown as {1} and {2} in the error message.
            /// </summary>
            protected int _minSize;
            protected int _maxSize;

            public EnsureElementSizeAttribute(int minSize, int maxSize)
            {
                _minSize = minSize;
                _maxSize = maxSize;
            }

            /// <summary>
            /// For a jagged string[][], each inner array must hold at least one entry and between
            /// _minSize and _maxSize entries; a null value passes.
            /// </summary>
            public override bool IsValid(object value)
            {
                string[][] p_oStrings = value as string[][];

                if (p_oStrings != null)
                {
                    for (int i = 0; i < p_oStrings.Length; i++)
                    {
                        if ((p_oStrings[i].Length == 0) || p_oStrings[i].Length < _minSize || p_oStrings[i].Length > _maxSize) return false;
                    }
                }

                return true;
            }

            public override string FormatErrorMessage(string name)
            {
                // {0} is the property name, {1} the minimum and {2} the maximum.
                return string.Format(CultureInfo.CurrentCulture, ErrorMessageString, name, _minSize, _maxSize);
            }
        }

        public class RetourCorrespondanceDuplicate
        {
            public Erreur error;
        }

        public class DataCorrespondanceDuplicate
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "BIC")]
            public string tablename { get; set; }
            /// <summary>
            /// Inputs whose output is replaced; the inputs themselves stay unchanged.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementSize(1, _LEN_INPUT_, ErrorMessage = "The elements of '{0}' must be not empty and between {1} and {2} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Selected correspondance array (input)", Example = new[] { "BK1 | AG1 | 005", "BK1 | AG1 | 006" })]
            public string[] selectedinput { get; set; }
            /// <summary>
            /// New output written to every selected correspondance; null is accepted.
            /// </summary>
            [DataMember]
            [StringLength(_LEN_OUTPUT_, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "New correspondance value (output)", Example = "BICXXXXXXXX")]
            public string output { get; set; }
        }

        /* Correspondance.create */

        public class DataCorrespondanceCreate
        {
            [DataMember]
            [Required]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Table name", Example = "BIC")]
            public string tablename { get; set; }
            /// <summary>
            /// Must have 1 to 255 characters, the same limit FileImport applies through
            /// IsLengthValid.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(_LEN_INPUT_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Correspondance value (input)", Example = "BK1 | AG1 | 007")]
            public string input { get; set; }
            /// <summary>
            /// Optional; FileImport accepts the same range of 0 to 2000 characters.
            /// </summary>
            [DataMember]
            [StringLength(_LEN_OUTPUT_, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Correspondance value (output)", Example = "BICXXXXXXX2")]
            public string output { get; set; }
        }

        /* FILE */ 

        public class DataFileImport
        {
            /// <summary>
            /// The whole string must consist of base64 characters, so line breaks fail validation;
            /// Convert.FromBase64String in FileImport still throws on bad padding, and that throw
            /// is reported as an error.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(@"[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Required = true, Description = "XML flow base64 encoded", Example = @"77u/PD94bWwgdmVyc2lvbj0iMS4wIiBlbmNvZGluZz0idXRmLTgiPz4NCjx0YWJsZXM+DQogICAgPHRhYmxlIG5hbWU9IkExMjM0NSIgZGVzY3JpcHRpb249IkExMjM0NSI+DQogICAgICAgIDxjb2x1bW5zPg0KICAgICAgICAgICAgPGNvbHVtbiBudW1iZXI9IjEiIG5hbWU9IjEiIElOT1VUPSIxIiAvPg0KICAgICAgICAgICAgPGNvbHVtbiBudW1iZXI9IjIiIG5hbWU9IjIiIElOT1VUPSIwIiAvPg0KICAgICAgICA8L2NvbHVtbnM+DQogICAgICAgIDx2YWx1ZXM+DQogICAgICAgICAgICA8dmFsdWUgaW49IkEiIG91dD0iQSIgLz4NCiAgICAgICAgICAgIDx2YWx1ZSBpbj0iQiIgb3V0PSJCIiAvPg0KICAgICAgICA8L3ZhbHVlcz4NCiAgICA8L3RhYmxlPg0KPC90YWJsZXM+")]
            public string sFileContent { get; set; }

            /// <summary>
            /// Optional. Null imports every table in the file and creates missing ones, while a
            /// name restricts the import to that table's values and creates no table.
            /// </summary>
            [DataMember]
            [StringLength(_LEN_NAME_, MinimumLength = 1, ErrorMessage = "The attribute '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Description = "Table name to import", Example = "RIBs")]
            public string tablename { get; set; }
        }

        public class RetourFileImport
        {
            public Erreur error;
            /// <summary>
            /// These counters count only successful creates and updates. Entries skipped by length
            /// checks or four-eyes, or whose call failed silently, are not counted.
            /// </summary>
            public int iNewTables = 0;
            public int iNewCorrespondances = 0;
            public int iUpdateCorrespondances = 0;
            /// <summary>
            /// Full table list read again from CTranscodage after the import.
            /// </summary>
            public List<Table> tables = null;
        }

        public class DataFileExport
        {
            /// <summary>
            /// The tables are exported in this order, each name having 1 to 20 characters.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementMaxSize(_LEN_NAME_, ErrorMessage = "The elements of '{0}' must be not empty and at max {1} characters long.")]
            [SwaggerWcfProperty(Required = true, Description = "Tables list", Example = new[] { "RIBs", "BIC" })]
            public List<string> tableslist { get; set; }
        }

        public class RetourFileExport
        {
            public Erreur error;

        }

        /* Getters */

        public class ListColumns
        {
            /// <summary>
            /// Target of the JSON returned by TableColumns in FileExport.
            /// </summary>
            public List<Column> list;
        }

        public class ListCorrespondances
        {
            /// <summary>
            /// Target of the JSON returned by CorrespondanceList in FileExport.
            /// </summary>
            public List<Correspondance> list;
        }

        public class Column
        {
            /// <summary>
            /// In the exported XML, id is written as the number attribute and inout as INOUT.
            /// </summary>
            public int id;
            public string name;
            public int inout;
        }



        /// <summary>
        /// Set by the constructor after session verification and left null for OPTIONS requests;
        /// every operation uses it for rights, the connection and the audit log.
        /// </summary>
        private UMAPIUser m_oLoggedUser;

        /// <summary>
        /// The four-eyes code and its message are returned whenever the four-eyes check blocks an
        /// action, separate from the right codes below.
        /// </summary>
        private static string _PERMISSION_ERROR_MSG_ = "Permission error";
        private static string _4EYES_ERROR_MSG_= "4 eyes error";
        private static int _4EYES_ERROR_ = 100;

        /// <summary>
        /// Function codes cast to UmapiEnums.UmapiFunctionsEnum for IsAllowedTo. The same number is
        /// returned as Erreur.number when the right is missing, so a client can tell which right
        /// failed.
        /// </summary>
        private static int _RIGHT_CONCEPTION_ACCESS_ = 673;
        private static int _RIGHT_CONCEPTION_EDIT_ = 607;
        private static int _RIGHT_CONCEPTION_CREATE_ = 608;
        private static int _RIGHT_CONCEPTION_UPDATE_ = 609;
        private static int _RIGHT_CONCEPTION_DELETE_ = 610;
        private static int _RIGHT_CONCEPTION_IMPORT_ = 611;
        private static int _RIGHT_CONCEPTION_EXPORT_ = 612;
        private static int _RIGHT_CORRESPONDANCES_ACCESS_ = 674;
        private static int _RIGHT_CORRESPONDANCES_CREATE_ = 614;
        private static int _RIGHT_CORRESPONDANCES_UPDATE_ = 615;
        private static int _RIGHT_CORRESPONDANCES_DELETE_ = 616;

        /// <summary>
        /// Static, so one switch turns console tracing on or off for all instances; the traces
        /// include exception messages and stack traces.
        /// </summary>
        public static bool Debug = false;

        /// <summary>
        /// Declared const because attribute arguments such as StringLength and EnsureElementMaxSize
        /// need compile-time values. FileImport applies the same limits by hand through
        /// IsLengthValid.
        /// </summary>
        const int _LEN_NAME_ = 20;
        const int _LEN_DESCRIPTION_ = 50;
        const int _LEN_INPUT_ = 255;
        const int _LEN_OUTPUT_ = 2000;

        /* In order to log in audit file */
        private string m_strWebUser = "";
        /// <summary>
        /// Workgroup and session token from the request headers, used only to verify the session;
        /// m_strWebUser is also the acting user passed to every CTranscodage write and four-eyes
        /// check.
        /// </summary>
        private string m_strWebWorkgroup = "";
        private string m_strWebsession = "";

        /// <summary>
        /// Attribute names read by FileImport and element and attribute names written by
        /// FileExport. FileImport's element paths ("//table", "columns//column", "values//value")
        /// are literals, so renaming an element constant must be matched there.
        /// </summary>
        const string cszXmlName = "name";
        const string cszXmlTables = "tables";
        const string cszXmlDescription = "description";
        const string cszXmlTable = "table";
        const string cszXmlColumn = "column";
        const string cszXmlColumns = "columns";
        const string cszXmlInOut = "INOUT";
        const string cszXmlValue = "value";
        const string cszXmlValues = "values";
        const string cszXmlIn = "in";
        const string cszXmlOut = "out";
        const string cszXmlNumber = "number";

        /// <summary>
        /// Culture for audit messages. It starts as the server's current culture and is replaced by
        /// the user's audit language once loading the user succeeds.
        /// </summary>
        System.Globalization.CultureInfo m_oAuditLang = System.Globalization.CultureInfo.CurrentCulture;

        /// <summary>
        /// Runs for each request because of PerCall. A missing header, or any failure while loading
        /// the user or checking the session, sets 403 and throws, so no operation body runs.
        /// </summary>
        public Transco()
        {
            // OPTIONS requests skip every header and session check and leave m_oLoggedUser null.
            if (string.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0) // Specific to Postman
            {
                // Get returns null when a header is absent, and WebHeaderCollection matches header
                // names case-insensitively.
                m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
                m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
                m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");

                // An empty header value is not null and passes here, leaving it to the session
                // verification below.
                if (m_strWebUser == null || m_strWebWorkgroup == null || m_strWebsession == null)
                {
                    /* Forbidden operation 403 */
                    if (Debug) Console.WriteLine("Http header is wrong.");

                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;

                    throw new ApplicationException("Forbidden access is denied");
                }

                try
                {
                    // Only the user code is URL-decoded; workgroup and session are used exactly as
                    // received.
                    m_strWebUser = WebUtility.UrlDecode(m_strWebUser);
                    /* User instanciated from class with freezed database */
                    m_oLoggedUser = new UMAPIUser();
                    m_oLoggedUser.Code = m_strWebUser;
                    // Affect workgroup to user
                    m_oLoggedUser.Workgroup = m_strWebWorkgroup;

                    // OpenSingleUser puts a new user object in the list that replaces the one
                    // built above. The workgroup info is therefore copied into the list first and
                    // back onto the new object afterwards.
                    UMAPIUsers l_oListU = new UMAPIUsers();
                    // Copy workgroup infos to the users list
                    l_oListU.CopyWorkgroupInfos(m_oLoggedUser);
                    // Open a single user
                    l_oListU.OpenSingleUser(m_oLoggedUser.Database, m_oLoggedUser, m_strWebUser);
                    // Get unique user on the list
                    m_oLoggedUser = (UMAPIUser)l_oListU[0];
                    // Get workgroup from list instance and copy it to user
                    m_oLoggedUser.CopyWorkgroupInfos(l_oListU);

                    // Read before the session check; if either this or VerifyWebSessionConn
                    // throws, the catch below turns it into 403.
                    m_oAuditLang = m_oLoggedUser.GetAuditLanguageCulture();

                    // Checks the session token against this user and workgroup; a failure here,
                    // like any earlier one, lands in the catch.
                    m_oLoggedUser.VerifyWebSessionConn(m_strWebUser, m_strWebWorkgroup, m_strWebsession, "CS", "FCS Web");
                }
                catch (Exception e)
                {
                    if (Debug)
                    {
                        Console.WriteLine("Session Error");
                        Console.WriteLine("HResult : " + e.HResult.ToString());
                        Console.WriteLine("Message :" + e.Message);
                        Console.WriteLine("Stack Trace :" + e.StackTrace);
                    }

                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
                    // Gives the client the underlying error code in a response header, while the
                    // exception text only says access is denied.
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", e.HResult.ToString());

                    throw new ApplicationException("Forbidden access is denied");
                    
                }
            }
        }

        /*** TABLE ***/
        [SwaggerWcfTag("Transco - Table", hide: false)]
        public RetourTableList TableList()
        {
            // Open to a user holding either the design access right or the correspondance access
            // right; a refusal reports the design access code in both cases.
            if (Debug) Console.WriteLine("TableList method has been called");

            RetourTableList ret = new RetourTableList();
            ret.error = new Erreur();

            try
            {
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_ACCESS_)) && !m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_ACCESS_))
                {
                    ret.error.number = _RIGHT_CONCEPTION_ACCESS_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                // Each operation opens a new CTranscodage on the user's active connection, so
                // nothing is kept between calls.
                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);
                // TableList returns JSON text that JavaScriptSerializer maps onto ListTables;
                // malformed JSON throws and is reported like any other failure.
                string p_oListTables = objTranco.TableList();

                JavaScriptSerializer js = new JavaScriptSerializer(); // using System.Web.Script.Serialization;
                ListTables lst = js.Deserialize<ListTables>(p_oListTables);

                ret.tables = lst.list;
            }
            catch (Exception e)
            {
                // Failures become a normal response with error filled in rather than an HTTP
                // error, and the exception's HResult becomes the error number.
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("TableList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        [SwaggerWcfTag("Transco - Table", hide: false)]
        public RetourTableDelete TableDelete(DataTableDelete data_in)
        {
            if (Debug) Console.WriteLine("TableDelete method has been called");

            RetourTableDelete ret = new RetourTableDelete();
            ret.error = new Erreur();

            try
            {
                // Deletion needs the design delete right; without it nothing is touched.
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_DELETE_)))
                {
                    ret.error.number = _RIGHT_CONCEPTION_DELETE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);
                // The design four-eyes setting is read once from the user's password policy; the
                // ternary only copies the bool.
                bool bFourOK = (new PasswordPolicyWeb(m_oLoggedUser).FourEyesConception) ? true : false;
                string tableName;
                bool flgOnly4EyesError = false;

                /* Loop tables instead od doing IN in sql => not critical but not optimized */
                for (int i = 0; i < data_in.tableslist.Count; i++)
                {
                    // Tables are handled one by one, skipping blocked tables and deleting the
                    // rest. With ["A","B"] where only A is blocked, B is deleted and the response
                    // still carries error 100.
                    tableName = data_in.tableslist[i];

                    if (bFourOK && (objTranco.TableFourEyesIsLastUser(m_strWebUser, tableName) != 0))
                    {
                        flgOnly4EyesError = true;
                    }
                    else
                    {
                        // An exception here ends the loop in the catch, and tables deleted on
                        // earlier iterations are not restored by this method.
                        objTranco.TableDelete(tableName);
                    }

                }

                // Reported only after the loop, so one blocked table does not stop the others.
                if (flgOnly4EyesError)
                {
                    ret.error.number = _4EYES_ERROR_;
                    ret.error.description = _4EYES_ERROR_MSG_;
                    return ret;
                }
                
            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("TableDelete error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        [SwaggerWcfTag("Transco - Table", hide: false)]
        public RetourTableColumns TableColumns(DataTableColumns data_in)
        {
            if (Debug) Console.WriteLine("TableColumns method has been called");

            RetourTableColumns ret = new RetourTableColumns();
            ret.error = new Erreur();

            try
            {
                // Reading columns for editing needs the design edit right rather than an access
                // right.
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_EDIT_)))
                {
                    ret.error.number = _RIGHT_CONCEPTION_EDIT_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                // The raw string is returned as is, without JSON parsing.
                ret.columns = objTranco.TableColumns(data_in.tablename);
            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("TableColumns error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        [SwaggerWcfTag("Transco - Table", hide: false)]
        public RetourTableUpdate TableUpdate(DataTableUpdate data_in)
        {
            if (Debug) Console.WriteLine("TableUpdate method has been called");

            RetourTableUpdate ret = new RetourTableUpdate();
            ret.error = new Erreur();

            try
            {
                /* Not in SQL for more performances */
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_UPDATE_)))
                {
                    ret.error.number = _RIGHT_CONCEPTION_UPDATE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                /* 4eyes */
                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);
                // The check uses previousname because that is the table as currently stored; when
                // it blocks, nothing is changed.
                if (new PasswordPolicyWeb(m_oLoggedUser).FourEyesConception && (objTranco.TableFourEyesIsLastUser(m_strWebUser, data_in.previousname) != 0))
                {
                    ret.error.number = _4EYES_ERROR_;
                    ret.error.description = _4EYES_ERROR_MSG_;
                    return ret;
                }


                /* Columns to create */
                string _pszColumnsNewName = ""; // ColumnNewNames;
                string _pszColumnsNewInOut = ""; // ColumnNewInOuts;
                // Names and in/out flags are built as two parallel '¨'-joined strings in the same
                // order, so the nth name pairs with the nth flag. [{ACCOUNT,1},{BANK,0}] gives
                // "ACCOUNT¨BANK" and "1¨0".
                if (data_in.columnstoadd != null)
                {
                    for (int i = 0; i < data_in.columnstoadd.Count; i++)
                    {
                        // The separator is added only once the string is non-empty, so none comes
                        // before the first item; this depends on names being non-empty, which
                        // validation enforces.
                        if (_pszColumnsNewName != "") _pszColumnsNewName += '¨';
                        _pszColumnsNewName += data_in.columnstoadd[i].name;
                        if (_pszColumnsNewInOut != "") _pszColumnsNewInOut += '¨';
                        // inout is an int, and string concatenation writes it as its digits, such
                        // as "0" or "1".
                        _pszColumnsNewInOut += data_in.columnstoadd[i].inout;
                    }
                }

                /* Columns to rename */
                string _pszIds = ""; // because Tranco.Rename has Ids and Names
                string _pszNames = "";
                // Renames pair each id with a new name as parallel strings, so [{id 2, name
                // ACC},{id 4, name BK}] gives "2¨4" and "ACC¨BK".
                if (data_in.columnstoupd != null)
                {
                    for (int i = 0; i < data_in.columnstoupd.Count; i++)
                    {
                        if (_pszIds != "") _pszIds += '¨';
                        _pszIds += data_in.columnstoupd[i].id.ToString();
                        if (_pszNames != "") _pszNames += '¨';
                        _pszNames += data_in.columnstoupd[i].name;
                    }
                }

                /* Columns to delete*/
                /* _pszIds */
                string _pszColumnsDelete = "";
                // Deletions send ids only, so ids 3 and 5 give "3¨5". All three groups, with both
                // names, reach CTranscodage.TableUpdate in one call.
                if (data_in.columnstodel != null)
                {
                    for (int i = 0; i < data_in.columnstodel.Count; i++)
                    {
                        if (_pszColumnsDelete != "") _pszColumnsDelete += '¨';
                        _pszColumnsDelete += data_in.columnstodel[i].id.ToString();
                    }
                }
                
                /* Transco */
                objTranco.TableUpdate(m_strWebUser, data_in.previousname, data_in.name, data_in.description, _pszColumnsNewName, _pszColumnsNewInOut, _pszIds, _pszNames, _pszColumnsDelete);

            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("TableUpdate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        [SwaggerWcfTag("Transco - Table", hide: false)]
        public RetourTableUpdate TableCreate(DataTableCreate data_in)
        {
            if (Debug) Console.WriteLine("TableCreate method has been called");

            RetourTableUpdate ret = new RetourTableUpdate();
            ret.error = new Erreur();

            try
            {
                // Creation needs the design create right, and no four-eyes check applies.
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_CREATE_)))
                {
                    ret.error.number = _RIGHT_CONCEPTION_CREATE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                /* strings in comobject are sent as char[] */
                string _pszColumnsNewName = "";
                string _pszColumnsNewInOut =  "";
                // Uses the same parallel '¨'-joined name and in/out strings as TableUpdate; an
                // empty list gives two empty strings.
                if (data_in.columnstoadd != null)
                {
                    for (int i = 0; i < data_in.columnstoadd.Count; i++)
                    {
                        if (_pszColumnsNewName != "") _pszColumnsNewName += '¨';
                        _pszColumnsNewName += data_in.columnstoadd[i].name;
                        if (_pszColumnsNewInOut != "") _pszColumnsNewInOut += '¨';
                        _pszColumnsNewInOut += data_in.columnstoadd[i].inout;
                    }
                }

                // The acting user is passed first, as in the other write calls, followed by name,
                // description and the joined column strings.
                objTranco.TableCreate(m_strWebUser, data_in.name, data_in.description, _pszColumnsNewName, _pszColumnsNewInOut);

            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("TableCreate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }


        /*** CORRESPONDANCE ***/
        [SwaggerWcfTag("Transco - Correspondence", hide: false)]
        public RetourCorrespondanceList CorrespondanceList(DataCorrespondanceList data_in)
        {
            if (Debug) Console.WriteLine("CorrespondanceList method has been called");

            RetourCorrespondanceList ret = new RetourCorrespondanceList();
            ret.error = new Erreur();

            try
            {
                // Listing needs only the correspondance access right, and both results are read
                // from the same opened CTranscodage.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_ACCESS_))
                {
                    ret.error.number = _RIGHT_CORRESPONDANCES_ACCESS_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);
                /* To display table with columns */
                ret.columns = objTranco.TableColumns(data_in.tablename);
                /* List correspondances in table */
                ret.correspondances = objTranco.CorrespondanceList(data_in.tablename);
            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("ValueList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        /* Translate */
        [SwaggerWcfTag("Transco - Correspondence", hide: false)]
        public CorrespondanceTranslateRep CorrespondanceTranslate(CorrespondanceTranslateReq p_oReq)
        {
            if (Debug) Console.WriteLine("CorrespondanceTranslate method has been called");

            CorrespondanceTranslateRep ret = new CorrespondanceTranslateRep();
            ret.error = new Erreur();

            try
            {
                // Translation uses the same access right as listing, not a write right.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_ACCESS_))
                {
                    ret.error.number = _RIGHT_CORRESPONDANCES_ACCESS_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);
                /* Translate the input value */
                ret.outvalue = objTranco.translate(p_oReq.tablename, p_oReq.invalue);
            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("CorrespondanceTranslate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }


        /* delete */
        [SwaggerWcfTag("Transco - Correspondence", hide: false)]
        public RetourCorrespondanceDelete CorrespondanceDelete(DataCorrespondanceDelete data_in)
        {
            if (Debug) Console.WriteLine("CorrespondanceDelete method has been called");

            RetourCorrespondanceDelete ret = new RetourCorrespondanceDelete();
            ret.error = new Erreur();

            try
            {
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_DELETE_)))
                {
                    ret.error.number = _RIGHT_CORRESPONDANCES_DELETE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                // Reads the correspondance four-eyes setting, which is separate from the design
                // setting used by TableDelete.
                bool bFourOK = (new PasswordPolicyWeb(m_oLoggedUser).FourEyesCorrespondances) ? true : false;

                string correspondance;
                bool flgOnly4EyesError = false;

                /* Loop correspondances instead od doing IN in sql => not critical but not optimized */
                for (int i = 0; i < data_in.correspondanceslist.Count; i++)
                {
                    // Blocked inputs are skipped and the rest deleted, as in TableDelete, and
                    // error 100 is reported after the loop.
                    correspondance = data_in.correspondanceslist[i];

                    if (bFourOK && (objTranco.CorrespondanceFourEyesIsLastUser(m_strWebUser, data_in.tablename, correspondance) != 0))
                    {
                        flgOnly4EyesError = true;
                    }
                    else
                    {
                        // An exception here stops the remaining deletions; inputs already deleted
                        // in this loop stay deleted as far as this method is concerned.
                        objTranco.CorrespondanceDelete(data_in.tablename, correspondance);
                    }

                }

                if (flgOnly4EyesError)
                {
                    ret.error.number = _4EYES_ERROR_;
                    ret.error.description = _4EYES_ERROR_MSG_;
                    return ret;
                }



            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("CorrespondanceDelete error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        /* update */
        [SwaggerWcfTag("Transco - Correspondence", hide: false)]
        public RetourCorrespondanceUpdate CorrespondanceUpdate(DataCorrespondanceUpdate data_in)
        {
            if (Debug) Console.WriteLine("CorrespondanceUpdate method has been called");

            RetourCorrespondanceUpdate ret = new RetourCorrespondanceUpdate();
            ret.error = new Erreur();

            try
            {
                /* Not in SQL for more performances */
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_UPDATE_)))
                {
                    ret.error.number = _RIGHT_CORRESPONDANCES_UPDATE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                // The four-eyes check that follows uses oldinput, the key as currently stored.
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                /* 4eyes */
                if (new PasswordPolicyWeb(m_oLoggedUser).FourEyesCorrespondances && (objTranco.CorrespondanceFourEyesIsLastUser(m_strWebUser, data_in.tablename, data_in.oldinput) != 0))
                {
                    ret.error.number = _4EYES_ERROR_;
                    ret.error.description = _4EYES_ERROR_MSG_;
                    return ret;
                }

                // Reached only when the four-eyes check passes; input may equal oldinput to change
                // the output alone.
                objTranco.CorrespondanceUpdate(m_strWebUser, data_in.tablename, data_in.oldinput, data_in.input, data_in.output);

            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("CorrespondanceUpdate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        /* duplicate*/
        [SwaggerWcfTag("Transco - Correspondence", hide: false)]
        public RetourCorrespondanceDuplicate CorrespondanceDuplicate(DataCorrespondanceDuplicate data_in)
        {
            if (Debug) Console.WriteLine("CorrespondanceDuplicate method has been called");

            RetourCorrespondanceDuplicate ret = new RetourCorrespondanceDuplicate();
            ret.error = new Erreur();

            try
            {

                // Duplication needs the update right rather than the create right, because it
                // rewrites existing correspondances.
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_UPDATE_)))
                {
                    ret.error.number = _RIGHT_CORRESPONDANCES_UPDATE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                /* 4eyes : Test first to avoid partial duplicate.*/
                if (new PasswordPolicyWeb(m_oLoggedUser).FourEyesCorrespondances)
                {
                    // Every input is checked before any write, so one blocked input stops the
                    // whole request with error 100 and nothing is changed.
                    for (int index = 0; index < data_in.selectedinput.Length; index++)
                    {
                        if (objTranco.CorrespondanceFourEyesIsLastUser(m_strWebUser, data_in.tablename, data_in.selectedinput[index]) != 0)
                        {
                            ret.error.number = _4EYES_ERROR_;
                            ret.error.description = _4EYES_ERROR_MSG_;
                            return ret;
                        }
                    }
                }

                /* Each correspondance must update in order to keep previous input as input and update outputs */
                for (int index = 0; index < data_in.selectedinput.Length; index++)
                {
                    // Passing the same value as old and new input keeps each key and sets its
                    // output to data_in.output. Inputs X and Y with output Z both end up mapping
                    // to Z.
                    objTranco.CorrespondanceUpdate(m_strWebUser, data_in.tablename, data_in.selectedinput[index], data_in.selectedinput[index], data_in.output);
                }

            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("CorrespondanceDuplicate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        /* create*/
        [SwaggerWcfTag("Transco - Correspondence", hide: false)]
        public RetourCorrespondanceUpdate CorrespondanceCreate(DataCorrespondanceCreate data_in)
        {
            if (Debug) Console.WriteLine("CorrespondanceCreate method has been called");

            RetourCorrespondanceUpdate ret = new RetourCorrespondanceUpdate();
            ret.error = new Erreur();

            try
            {

                // Creation needs the correspondance create right, and no four-eyes check is made.
                if (!(m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CORRESPONDANCES_CREATE_)))
                {
                    ret.error.number = _RIGHT_CORRESPONDANCES_CREATE_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }
                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                // Any check for an already existing input is left to CTranscodage, and an
                // exception it raises becomes the error.
                objTranco.CorrespondanceCreate(m_strWebUser, data_in.tablename, data_in.input, data_in.output);

            }
            catch (Exception e)
            {
                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("CorrespondanceCreate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        /* FILE */

        [SwaggerWcfTag("Transco - File", hide: false)]
        public RetourFileImport FileImport(DataFileImport data_in)
        {
            if (Debug) Console.WriteLine("FileImport method has been called");

            // Localised in the user's audit language. Every outcome writes it to the system audit:
            // as an error when the right is missing or an exception occurs, and as info on
            // success.
            string strAuditMessage = UMAPIException.resourceManager.GetString("UMAPIImportTransco", m_oAuditLang);

            RetourFileImport ret = new RetourFileImport();
            ret.error = new Erreur();
            ret.iNewTables = 0;
            ret.iNewCorrespondances = 0;
            ret.iUpdateCorrespondances = 0;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_IMPORT_))
                {
                    m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", strAuditMessage, _PERMISSION_ERROR_MSG_));
                    ret.error.number = _RIGHT_CONCEPTION_IMPORT_;
                    ret.error.description = _PERMISSION_ERROR_MSG_;
                    return ret;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                /* File input */
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.DtdProcessing = DtdProcessing.Prohibit; // => Prevent XXE const https://github.com/dotnet/runtime/issues/40603
                // Base64 is decoded to bytes and parsed from a memory stream, so the XML
                // declaration or a byte order mark decides the text encoding; undecodable base64
                // throws into the outer catch.
                XmlReader xmlReader = XmlReader.Create(new MemoryStream(Convert.FromBase64String(data_in.sFileContent)), settings);

                /* XML Load and parse : Failed with unspecified error => xmlReader.MoveToContent(); before*/
                XmlDocument xmldocTranscoage = new XmlDocument()
                {
                    XmlResolver = null // Prevent XXE https://stackoverflow.com/questions/34721399/correct-usage-of-xmldocument-safe-from-xxe
                };
                // Loading through the configured reader keeps DTD processing prohibited. Malformed
                // XML throws and ends the import in the outer catch before anything is written.
                xmldocTranscoage.Load(xmlReader);

                // Four-eyes applies only to updates of values that already exist; new values are
                // created without it.
                bool bFourOK = new PasswordPolicyWeb(m_oLoggedUser).FourEyesCorrespondances;
                bool flgOnly4EyesError = false;

                // '//table' finds table elements at any depth. Each is read for name and
                // description attributes, columns/column children with name and INOUT, and
                // values/value children with in and out.
                foreach (XmlNode node in xmldocTranscoage.SelectNodes(@"//table"))
                {
                    /* table name id string */
                    string p_oTabln = node.Attributes[cszXmlName].Value;

                    // A table name outside 1 to 20 characters skips that table and its values. A
                    // missing name attribute instead makes Attributes[...] return null and .Value
                    // throw, ending the import in the outer catch with earlier writes kept.
                    if (!IsLengthValid(p_oTabln, 1, _LEN_NAME_)) continue;

                    // A null tablename means a full import, where missing tables are created from
                    // the file before their values are loaded.
                    if (data_in.tablename == null)
                    {
                        /* Create table */
                        string p_oTableDescription = node.Attributes[cszXmlDescription].Value;

                        /* Retrieve columns attributes */
                        string p_oNewColumnNames = "";
                        string p_oNewColumnPos = "";
                        // The description may be empty but not longer than 50 characters. A bad
                        // description or any bad column name marks the table invalid without
                        // stopping the column loop.
                        bool bTableValid = IsLengthValid(p_oTableDescription, 0, _LEN_DESCRIPTION_);
                        foreach (XmlNode columnNode in node.SelectNodes(@"columns//column"))
                        {
                            string p_oColumnName = columnNode.Attributes[cszXmlName].Value;
                            string p_oColumnInout = columnNode.Attributes[cszXmlInOut].Value; // Potentiel hack

                            if (!IsLengthValid(p_oColumnName, 1, _LEN_NAME_)) bTableValid = false;

                            // Builds the same parallel '¨'-joined strings as TableCreate, with
                            // INOUT passed exactly as written in the file.
                            if (p_oNewColumnNames != "") p_oNewColumnNames += '¨';
                            p_oNewColumnNames += p_oColumnName;
                            if (p_oNewColumnPos != "") p_oNewColumnPos += '¨';
                            p_oNewColumnPos += p_oColumnInout;

                        }

                        // Created only when valid and TableExists returns 0. An existing table
                        // keeps its definition, and only its values are merged below.
                        if (bTableValid && objTranco.TableExists(p_oTabln) == 0)
                        {
                            // A failed create is swallowed and not counted, and the values below
                            // are still attempted, each of which may fail on its own.
                            try
                            {
                                objTranco.TableCreate(m_strWebUser, p_oTabln, p_oTableDescription, p_oNewColumnNames, p_oNewColumnPos);
                                ret.iNewTables++;
                            }
                            catch
                            {
                            }
                        }

                    }

                    // Values are loaded for every table in a full import, or only for the
                    // requested table; string == compares names exactly and case-sensitively.
                    if (data_in.tablename == null || (data_in.tablename == p_oTabln))
                    {
                        /* create values */
                        foreach (XmlNode valueNode in node.SelectNodes(@"values//value"))
                        {
                            string p_oIn = valueNode.Attributes[cszXmlIn].Value;
                            string p_oOut = valueNode.Attributes[cszXmlOut].Value;

                            // The input must have 1 to 255 characters and the output 0 to 2000; a
                            // value outside these bounds is skipped without any report.
                            if (!IsLengthValid(p_oIn, 1, _LEN_INPUT_) || !IsLengthValid(p_oOut, 0, _LEN_OUTPUT_)) continue;

                            /* Check for existence for update instead of create*/
                            if (objTranco.CorrespondanceExists(p_oTabln, p_oIn) == 0)
                            {
                                try
                                {
                                    // Only values whose input does not exist yet are created here;
                                    // a failure is swallowed and not counted.
                                    objTranco.CorrespondanceCreate(m_strWebUser, p_oTabln, p_oIn, p_oOut);
                                    ret.iNewCorrespondances++;
                                }
                                catch
                                {
                                }
                            }
                            else
                            {
                                /* value already exist update it*/
                                if (bFourOK && (objTranco.CorrespondanceFourEyesIsLastUser(m_strWebUser, p_oTabln, p_oIn) != 0))
                                {
                                    // A blocked update is skipped and the import continues, with
                                    // error 100 set only at the end.
                                    flgOnly4EyesError = true;
                                    continue;
                                }
                                try
                                {
                                    // The same input is given as old and new, so only the output
                                    // changes: a file value in=A out=B on an existing A sets A's
                                    // output to B.
                                    objTranco.CorrespondanceUpdate(m_strWebUser, p_oTabln, p_oIn, p_oIn, p_oOut);
                                    ret.iUpdateCorrespondances++;
                                }
                                catch
                                {
                                }
                            }
                        }

                    }
                }


                if (xmlReader != null)
                {
                    xmlReader.Close();
                    xmlReader.Dispose();
                }

                // The table list is reloaded after the import so the client also receives tables
                // just created.
                string p_oListTables = objTranco.TableList();

                JavaScriptSerializer js = new JavaScriptSerializer(); // using System.Web.Script.Serialization;
                ListTables lst = js.Deserialize<ListTables>(p_oListTables);
                ret.tables = lst.list;

                // Set after tables and counters are filled, so a four-eyes result still carries
                // the counts and the table list.
                if (flgOnly4EyesError)
                {
                    ret.error.number = _4EYES_ERROR_;
                    ret.error.description = _4EYES_ERROR_MSG_;
                }

                // The info audit is written even when error 100 has been set.
                m_oLoggedUser.SystemAudit.AddSystemInfoLog(strAuditMessage);
            }
            catch (Exception e)
            {
                // The exception message is appended to the localised audit text before the error
                // is returned to the client.
                m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", strAuditMessage, e.Message));

                ret.error.number = e.HResult;
                ret.error.description = e.Message;

                if (Debug) Console.WriteLine("TableCreate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return ret;
            }

            return ret;
        }

        /// <summary>
        /// True only for a non-null string whose length lies within both bounds, inclusive.
        /// ("RIBs",1,20) is true, ("",1,20) false, ("",0,50) true and null always false.
        /// </summary>
        private static bool IsLengthValid(string value, int minLength, int maxLength)
        {
            return value != null && value.Length >= minLength && value.Length <= maxLength;
        }

        [SwaggerWcfTag("Transco - File", hide: false)]
        public System.IO.Stream FileExport(DataFileExport data_in)
        {
            if (Debug) Console.WriteLine("FileExport method has been called");

            string strAuditMessage = UMAPIException.resourceManager.GetString("UMAPIExportTransco", m_oAuditLang);

            try
            {
                // Without the right, the response is still a stream, holding the plain text
                // "<right code> Permission error" instead of XML, so clients must check its
                // content.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CONCEPTION_EXPORT_))
                {
                    m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", strAuditMessage, _PERMISSION_ERROR_MSG_));

                    MemoryStream ms_err = new MemoryStream();
                    string p_oresult_err = _RIGHT_CONCEPTION_EXPORT_.ToString() + " " + _PERMISSION_ERROR_MSG_;
                    byte[] p_obytes_err = System.Text.Encoding.UTF8.GetBytes(p_oresult_err);
                    ms_err.Write(p_obytes_err, 0, p_obytes_err.Length);
                    ms_err.Position = 0;
                    return ms_err;
                }

                CTranscodage objTranco = new CTranscodage();
                objTranco.Open(m_oLoggedUser.ActiveConnection);

                MemoryStream ms = new MemoryStream();

                // XML is written into a memory stream in UTF-8 with 4-space indentation, and that
                // same stream is returned to the client.
                System.Xml.XmlTextWriter writer = new System.Xml.XmlTextWriter(ms, System.Text.Encoding.UTF8);
                writer.Formatting = Formatting.Indented;
                writer.Indentation = 4;

                writer.WriteStartDocument();

                // Layout is tables/table(name, description)/columns/column(number, name, INOUT)
                // followed by values/value(in, out), the structure FileImport reads back.
                writer.WriteStartElement(cszXmlTables); /* <tables> */

                string tableName;
                string tableDescription;
                string p_oListColumns;
                string p_oListCorrespondances;
                // Tables are exported in the requested order with names used as given. A failure
                // in TableDescription, TableColumns or CorrespondanceList ends the export in the
                // catch.
                for (int i = 0; i < data_in.tableslist.Count; i++)
                {
                    tableName = data_in.tableslist[i];

                    writer.WriteStartElement(cszXmlTable); /* <table ..> */
                    writer.WriteAttributeString(cszXmlName, tableName);
                    writer.WriteAttributeString(cszXmlDescription, objTranco.TableDescription(tableName));

                    /* List Columns */
                    p_oListColumns = objTranco.TableColumns(tableName);
                    // One serializer is created per table and reused for the correspondance JSON
                    // below.
                    JavaScriptSerializer js = new JavaScriptSerializer(); // using System.Web.Script.Serialization;
                    // TableColumns returns JSON whose list property is mapped onto ListColumns and
                    // its Column items.
                    ListColumns lst = js.Deserialize<ListColumns>(p_oListColumns);

                    writer.WriteStartElement(cszXmlColumns); /* <columns> */
                    for (int j = 0; j < lst.list.Count; j++)
                    {
                        writer.WriteStartElement(cszXmlColumn); /* <column ..> */
                        writer.WriteAttributeString(cszXmlNumber, lst.list[j].id.ToString());
                        writer.WriteAttributeString(cszXmlName, lst.list[j].name);
                        writer.WriteAttributeString(cszXmlInOut, lst.list[j].inout.ToString());
                        writer.WriteEndElement(); /* </column> */

                    }
                    writer.WriteEndElement(); /* </columns> */


                    writer.WriteStartElement(cszXmlValues); /* <values> */
                    // The same CorrespondanceList string that the CorrespondanceList operation
                    // returns unparsed is parsed as JSON here.
                    p_oListCorrespondances = objTranco.CorrespondanceList(tableName);
                    ListCorrespondances corr = js.Deserialize<ListCorrespondances>(p_oListCorrespondances);

                    for (int j = 0; j < corr.list.Count; j++)
                    {
                        writer.WriteStartElement(cszXmlValue); /* <value ..> */
                        // WriteAttributeString escapes quotes, ampersands and angle brackets, so
                        // inputs and outputs containing them still produce well-formed XML.
                        writer.WriteAttributeString(cszXmlIn, corr.list[j].input);
                        writer.WriteAttributeString(cszXmlOut, corr.list[j].output);
                        writer.WriteEndElement();  /* </value> */
                    }
                    writer.WriteEndElement(); /* </values> */

                    writer.WriteEndElement(); /* </table> */
                }

                writer.WriteEndElement(); /* </tables> */

                // Pushes the writer's buffered XML into the memory stream; without it the stream
                // could be cut short before it is rewound.
                writer.Flush();

                // Rewinding to the start lets WCF read the whole document from the returned
                // stream.
                ms.Position = 0;
                m_oLoggedUser.SystemAudit.AddSystemInfoLog(strAuditMessage);

                return ms;

            }
            catch (Exception e)
            {
                m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", strAuditMessage, e.Message));

                // Errors are returned as a plain-text stream "<HResult> <message>" in place of the
                // XML document.
                MemoryStream ms_err = new MemoryStream();
                string p_oresult_err = e.HResult.ToString() + " " + e.Message;
                byte[] p_obytes_err = System.Text.Encoding.UTF8.GetBytes(p_oresult_err);
                ms_err.Write(p_obytes_err, 0, p_obytes_err.Length);
                ms_err.Position = 0;
                return ms_err;
            }
        }

    }
}

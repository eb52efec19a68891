/*
 * Imports an import-status response file into the DTSSTMTIMPRPT table, one row per element of the
 * statement_list, report_list, notification_list and message_list arrays. The file is read token
 * by token with a Newtonsoft JsonTextReader, and each array element is copied by reflection into a
 * reusable ImpStatement, ImpReport, ImpNotification or ImpMessage object. When an element closes,
 * missing values are replaced with defaults and a positional ADODB INSERT is run on one shared
 * Command. Every insert happens inside a single transaction, which is committed after the whole
 * file is read and rolled back on any exception. The response file is deleted afterwards unless
 * Debug is set.
 */
using ADODB;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Takes the response file path, the job id, the work group and two numeric flags that are
        /// written unchanged into every inserted row. Exceptions are rethrown as a new Exception
        /// carrying only the original message text.
        /// </summary>
        public void DematImpReportStmt(string p_strRespFile, string p_strIdJob, string p_strWourkGroup, int p_iStmtIntegrity, int p_iStmtConyinuity)
        {
            // One connection and one command serve every insert, so all rows share the same
            // transaction. The command's parameter collection is emptied after each Execute.
            Connection t_Cnnx = new Connection();
            Command t_Cmd = new Command();

            // There is one working object per array kind, and each receives the properties of the
            // element being read. After each insert it is replaced with a fresh instance so values
            // from the previous element do not carry over.
            ImpStatement t_stmt = new ImpStatement();
            ImpReport t_report = new ImpReport();
            ImpNotification t_notification = new ImpNotification();
            ImpMessage t_message = new ImpMessage();
            Root t_Root = new Root();

            // Receives the affected-row count from each Execute call; the value is not read
            // afterwards.
            object recordsAffected = Type.Missing;
            // Holds the nesting level returned by BeginTrans, which stays 0 if the failure happens
            // before the transaction starts. The catch block uses this to decide whether a
            // rollback is possible.
            int t_Opentrans = 0;
            bool t_notstart = false;
            try
            {
                // Client-side cursor location is set before Open because it applies to the
                // connection as it is opened.
                t_Cnnx.CursorLocation = CursorLocationEnum.adUseClient;
                // When DsnFiType is 1, the transaction runs at read-uncommitted isolation; any
                // other value keeps the provider default.
                if (DsnFiType == 1) t_Cnnx.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted;
                t_Cnnx.Open(DsnFi, "", "", -1);
                t_Cmd.ActiveConnection = t_Cnnx;

                // Begins the transaction that wraps every insert. Nothing is written permanently
                // until CommitTrans succeeds after the file has been fully read.
                t_Opentrans = t_Cnnx.BeginTrans();

                var serializer = new JsonSerializer();
                // The three readers are nested in using blocks so the file handle is released
                // before the finally block tries to delete the file.
                using (var s = File.Open(p_strRespFile, FileMode.Open))
                using (var sr = new StreamReader(s))
                using (var reader = new JsonTextReader(sr))
                {
                    // Holds the name of the last PropertyName token whose value has not yet been
                    // assigned. The value is applied on the next token, which is the value token
                    // that follows the name.
                    string jsonProperty = "";
                    // The outer loop walks the whole document. Reaching one of the four array
                    // property names hands control to an inner loop that consumes that array, and
                    // every other token is treated as a root-level property.
                    while (reader.Read())
                    {
                        // The four branches are tried in order, and each inner loop returns only
                        // after the matching array's EndArray. The arrays can therefore appear in
                        // any order in the file, and an absent array simply produces no rows.
                        if ((reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "statement_list") | t_notstart)
                        {
                            t_notstart = false;
                            jsonProperty = "";
                            // The first token read here is the array's StartArray, which neither
                            // assigns a property nor triggers an insert.
                            while (reader.Read())
                            {
                                // The array is closed when an EndArray is read with a Path of
                                // exactly "statement_list", as it is for an array that is a direct
                                // property of the root object. This check also ends the loop at
                                // once for an empty array, so no row is inserted.
                                if (string.Compare(reader.Path, "statement_list") == 0 && reader.TokenType.ToString() == "EndArray") break;
                                // The pending-name check runs before the current token is
                                // examined. A name read on one pass is therefore applied to the
                                // value token on the next pass.
                                if (!string.IsNullOrEmpty(jsonProperty))
                                {
                                    // Maps the JSON property name to a public property of the same
                                    // name on ImpStatement; the match is case-sensitive. When no
                                    // property matches, the name stays pending until the next
                                    // PropertyName replaces it.
                                    PropertyInfo t_PropertyInfo = t_stmt.GetType().GetProperty(jsonProperty);
                                    if (t_PropertyInfo != null)
                                    {
                                        if (Debug) Console.WriteLine("\t\tstatement_list -> PropertyName :[" + jsonProperty + "] Value :[" + reader.Value?.ToString() + "]");
                                        // Converts with the invariant culture so numeric and date
                                        // strings parse the same way on any machine locale. A JSON
                                        // null aimed at a value-type property makes ChangeType
                                        // throw, which sends control to the catch block and rolls
                                        // back every row already inserted.
                                        t_PropertyInfo.SetValue(t_stmt, Convert.ChangeType(reader.Value, t_PropertyInfo.PropertyType, CultureInfo.InvariantCulture));
                                        jsonProperty = "";
                                    }
                                    else
                                    {
                                        if (Debug) Console.WriteLine("\t\t" + jsonProperty + " does not exist for statement_list level.");

                                    }

                                }
                                // Records the name for the next pass. A property that was just
                                // assigned cleared the pending name before this line runs, so the
                                // new name is never overwritten.
                                if (reader.TokenType.ToString() == "PropertyName") jsonProperty = reader.Value.ToString();
                                // Every EndObject token read inside the array triggers an insert
                                // for the object built so far.
                                if (reader.TokenType.ToString() == "EndObject")
                                {
                                    if (Debug) Console.WriteLine("EndObject statement_list");
                                    // Empty account, company, currency and BIC values are stored
                                    // as "N/A" so these text columns always receive a non-empty
                                    // value.
                                    if (string.IsNullOrEmpty(t_stmt.ibanaccountid)) t_stmt.ibanaccountid = "N/A";
                                    if (string.IsNullOrEmpty(t_stmt.cptecompany)) t_stmt.cptecompany = "N/A";
                                    if (string.IsNullOrEmpty(t_stmt.cptecurrency)) t_stmt.cptecurrency = "N/A";
                                    if (string.IsNullOrEmpty(t_stmt.bicbank)) t_stmt.bicbank = "N/A";
                                    // An empty id becomes "0" so that the numeric STATEMENTID
                                    // parameter always receives a number string.
                                    if (string.IsNullOrEmpty(t_stmt.statementid)) t_stmt.statementid = "0";
                                    // A DateTime still equal to new DateTime() was never set from
                                    // the JSON. It is replaced with 1970-01-01 before it reaches
                                    // the adDBTimeStamp parameter.
                                    if (t_stmt.closingbalancedatetime == new DateTime()) t_stmt.closingbalancedatetime = new DateTime(1970, 1, 1);
                                    if (t_stmt.creadate == new DateTime()) t_stmt.creadate = new DateTime(1970, 1, 1);

                                    // The ? placeholders are bound by position, so the Append
                                    // calls below must follow this column order exactly.
                                    t_Cmd.CommandText = "INSERT INTO DTSSTMTIMPRPT (IDJOB,IBANACCOUNTID,STATEMENTID,STATUS,ERROR,LOCALACCOUNTID,STMTINTEGRITY,STMTCONYINUITY,WORKGROUP,BICBANK,CPTECOMPANY,NBRENTRY,CLOSINGBALANCEDATETIME,CREADATE,CPTECURRENCY) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
                                    // Only the value matters for binding; the names given to
                                    // CreateParameter do not tie a parameter to a column.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, t_stmt.ibanaccountid)); ;
                                    // Parameters[2] is the parameter just appended. Inserting or
                                    // removing a parameter earlier in the list shifts every
                                    // hard-coded index used for NumericScale and Precision. The
                                    // numeric id is sent as an integer of up to 16 digits.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STATEMENTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_stmt.statementid));
                                    t_Cmd.Parameters[2].NumericScale = 0;
                                    t_Cmd.Parameters[2].Precision = 16;
                                    // STATUS is 1 only when status is exactly "created"; any other
                                    // text, including null, gives 0.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_stmt.status == "created" ? 1 : 0));
                                    t_Cmd.Parameters[3].NumericScale = 0;
                                    t_Cmd.Parameters[3].Precision = 5;
                                    // Declared with size int.MaxValue so that error text of any
                                    // length can be bound as a long text value.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("ERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, int.MaxValue, t_stmt.error));
                                    // Derives the local account id by dropping the first four
                                    // characters of the account id. For example, "AB12XYZ789"
                                    // becomes "XYZ789", while "N/A" (length 3) is kept as is.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("LOCALACCOUNTID", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, t_stmt.ibanaccountid.Length > 4 ? t_stmt.ibanaccountid.Substring(4) : t_stmt.ibanaccountid));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTINTEGRITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtIntegrity));
                                    t_Cmd.Parameters[6].NumericScale = 0;
                                    t_Cmd.Parameters[6].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTCONYINUITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtConyinuity));
                                    t_Cmd.Parameters[7].NumericScale = 0;
                                    t_Cmd.Parameters[7].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("WORKGROUP", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_strWourkGroup));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("BICBANK", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 20, t_stmt.bicbank));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CPTECOMPANY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, t_stmt.cptecompany));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("NBRENTRY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_stmt.nbrentry));
                                    t_Cmd.Parameters[11].NumericScale = 0;
                                    t_Cmd.Parameters[11].Precision = 16;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CLOSINGBALANCEDATETIME", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, t_stmt.closingbalancedatetime));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CREADATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, t_stmt.creadate));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CPTECURRENCY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, t_stmt.cptecurrency));


                                    // adExecuteNoRecords tells ADO the statement returns no rows,
                                    // so no recordset is built. An insert failure throws here and
                                    // ends the whole import through the catch block.
                                    t_Cmd.Execute(out recordsAffected, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                    // Clears the shared collection so the next element's Append
                                    // calls start again at index 0. Deleting from the end keeps
                                    // the remaining indexes valid while the loop runs.
                                    for (int i = t_Cmd.Parameters.Count - 1; i >= 0; i--) t_Cmd.Parameters.Delete(i);

                                    // Looks one token ahead after the element closes. If that
                                    // token is the array's EndArray, the loop ends here; otherwise
                                    // the token, usually the next element's StartObject, is
                                    // consumed without effect.
                                    reader.Read();
                                    if (string.Compare(reader.Path, "statement_list") == 0 && reader.TokenType.ToString() == "EndArray")
                                    {
                                        break;
                                    }


                                    // A fresh object is created for the next element, so
                                    // properties the next element leaves out keep their defaults
                                    // instead of the previous element's values.
                                    t_stmt = null;
                                    t_stmt = new ImpStatement();
                                }

                            }
                        }

                        else if ((reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "report_list") | t_notstart)
                        {
                            t_notstart = false;
                            jsonProperty = "";
                            while (reader.Read())
                            {
                                // Follows the same token-by-token pattern as statement_list. The
                                // closing check applies to an EndArray whose Path is
                                // "report_list".
                                if (string.Compare(reader.Path, "report_list") == 0 && reader.TokenType.ToString() == "EndArray") break;
                                if (!string.IsNullOrEmpty(jsonProperty))
                                {
                                    PropertyInfo t_PropertyInfo = t_report.GetType().GetProperty(jsonProperty);
                                    if (t_PropertyInfo != null)
                                    {
                                        if (Debug) Console.WriteLine("\t\treport_list -> PropertyName :[" + jsonProperty + "] Value :[" + reader.Value?.ToString() + "]");
                                        // Report properties are filled from the same
                                        // name-then-value token pairs and converted with the
                                        // invariant culture.
                                        t_PropertyInfo.SetValue(t_report, Convert.ChangeType(reader.Value, t_PropertyInfo.PropertyType, CultureInfo.InvariantCulture));
                                        jsonProperty = "";
                                    }
                                    else
                                    {
                                        if (Debug) Console.WriteLine("\t\t" + jsonProperty + " does not exist for report_list level.");

                                    }

                                }
                                if (reader.TokenType.ToString() == "PropertyName") jsonProperty = reader.Value.ToString();
                                if (reader.TokenType.ToString() == "EndObject")
                                {
                                    if (Debug) Console.WriteLine("EndObject report_list");
                                    if (string.IsNullOrEmpty(t_report.ibanaccountid)) t_report.ibanaccountid = "N/A";
                                    if (string.IsNullOrEmpty(t_report.cptecompany)) t_report.cptecompany = "N/A";
                                    if (string.IsNullOrEmpty(t_report.cptecurrency)) t_report.cptecurrency = "N/A";
                                    if (string.IsNullOrEmpty(t_report.bicbank)) t_report.bicbank = "N/A";
                                    // Reports have no closing balance date, so only the report id
                                    // and creadate receive defaults besides the text columns.
                                    if (string.IsNullOrEmpty(t_report.reportid)) t_report.reportid = "0";
                                    if (t_report.creadate == new DateTime()) t_report.creadate = new DateTime(1970, 1, 1);

                                    // Same layout as the statement insert, minus
                                    // CLOSINGBALANCEDATETIME and with REPORTID in place of
                                    // STATEMENTID. There are 14 placeholders, and the hard-coded
                                    // indexes 2, 3, 6, 7 and 11 still line up because the removed
                                    // column came after NBRENTRY.
                                    t_Cmd.CommandText = "INSERT INTO DTSSTMTIMPRPT (IDJOB,IBANACCOUNTID,REPORTID,STATUS,ERROR,LOCALACCOUNTID,STMTINTEGRITY,STMTCONYINUITY,WORKGROUP,BICBANK,CPTECOMPANY,NBRENTRY,CREADATE,CPTECURRENCY) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, t_report.ibanaccountid)); ;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("REPORTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_report.reportid));
                                    t_Cmd.Parameters[2].NumericScale = 0;
                                    t_Cmd.Parameters[2].Precision = 16;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_report.status == "created" ? 1 : 0));
                                    t_Cmd.Parameters[3].NumericScale = 0;
                                    t_Cmd.Parameters[3].Precision = 5;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("ERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, int.MaxValue, t_report.error));
                                    // Same four-character trim of the account id as for
                                    // statements.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("LOCALACCOUNTID", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, t_report.ibanaccountid.Length > 4 ? t_report.ibanaccountid.Substring(4) : t_report.ibanaccountid));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTINTEGRITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtIntegrity));
                                    t_Cmd.Parameters[6].NumericScale = 0;
                                    t_Cmd.Parameters[6].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTCONYINUITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtConyinuity));
                                    t_Cmd.Parameters[7].NumericScale = 0;
                                    t_Cmd.Parameters[7].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("WORKGROUP", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_strWourkGroup));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("BICBANK", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 20, t_report.bicbank));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CPTECOMPANY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, t_report.cptecompany));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("NBRENTRY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_report.nbrentry));
                                    t_Cmd.Parameters[11].NumericScale = 0;
                                    t_Cmd.Parameters[11].Precision = 16;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CREADATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, t_report.creadate));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CPTECURRENCY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, t_report.cptecurrency));


                                    // Each report element becomes its own row in the shared
                                    // transaction.
                                    t_Cmd.Execute(out recordsAffected, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                    for (int i = t_Cmd.Parameters.Count - 1; i >= 0; i--) t_Cmd.Parameters.Delete(i);

                                    // Same one-token look-ahead as for statements, checked against
                                    // the "report_list" path.
                                    reader.Read();
                                    if (string.Compare(reader.Path, "report_list") == 0 && reader.TokenType.ToString() == "EndArray")
                                    {
                                        break;
                                    }


                                    t_report = null;
                                    t_report = new ImpReport();
                                }

                            }
                        }
                        else if ((reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "notification_list") | t_notstart)
                        {
                            t_notstart = false;
                            jsonProperty = "";
                            while (reader.Read())
                            {
                                if (string.Compare(reader.Path, "notification_list") == 0 && reader.TokenType.ToString() == "EndArray") break;
                                if (!string.IsNullOrEmpty(jsonProperty))
                                {
                                    PropertyInfo t_PropertyInfo = t_notification.GetType().GetProperty(jsonProperty);
                                    if (t_PropertyInfo != null)
                                    {
                                        if (Debug) Console.WriteLine("\t\tnotification_list -> PropertyName :[" + jsonProperty + "] Value :[" + reader.Value?.ToString() + "]");
                                        t_PropertyInfo.SetValue(t_notification, Convert.ChangeType(reader.Value, t_PropertyInfo.PropertyType, CultureInfo.InvariantCulture));
                                        jsonProperty = "";
                                    }
                                    else
                                    {
                                        if (Debug) Console.WriteLine("\t\t" + jsonProperty + " does not exist for notification_list level.");

                                    }

                                }
                                if (reader.TokenType.ToString() == "PropertyName") jsonProperty = reader.Value.ToString();
                                if (reader.TokenType.ToString() == "EndObject")
                                {
                                    if (Debug) Console.WriteLine("EndObject notification_list");
                                    if (string.IsNullOrEmpty(t_notification.ibanaccountid)) t_notification.ibanaccountid = "N/A";
                                    if (string.IsNullOrEmpty(t_notification.cptecompany)) t_notification.cptecompany = "N/A";
                                    if (string.IsNullOrEmpty(t_notification.cptecurrency)) t_notification.cptecurrency = "N/A";
                                    if (string.IsNullOrEmpty(t_notification.bicbank)) t_notification.bicbank = "N/A";
                                    // An empty notification id becomes "0" for the numeric
                                    // NOTIFICATIONID parameter.
                                    if (string.IsNullOrEmpty(t_notification.notificationid)) t_notification.notificationid = "0";
                                    if (t_notification.creadate == new DateTime()) t_notification.creadate = new DateTime(1970, 1, 1);

                                    // There are 14 placeholders in the same order as the report
                                    // insert, so the hard-coded indexes 2, 3, 6, 7 and 11 still
                                    // match.
                                    t_Cmd.CommandText = "INSERT INTO DTSSTMTIMPRPT (IDJOB,IBANACCOUNTID,NOTIFICATIONID,STATUS,ERROR,LOCALACCOUNTID,STMTINTEGRITY,STMTCONYINUITY,WORKGROUP,BICBANK,CPTECOMPANY,NBRENTRY,CREADATE,CPTECURRENCY) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, t_notification.ibanaccountid)); ;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("NOTIFICATIONID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_notification.notificationid));
                                    t_Cmd.Parameters[2].NumericScale = 0;
                                    t_Cmd.Parameters[2].Precision = 16;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_notification.status == "created" ? 1 : 0));
                                    t_Cmd.Parameters[3].NumericScale = 0;
                                    t_Cmd.Parameters[3].Precision = 5;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("ERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, int.MaxValue, t_notification.error));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("LOCALACCOUNTID", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, t_notification.ibanaccountid.Length > 4 ? t_notification.ibanaccountid.Substring(4) : t_notification.ibanaccountid));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTINTEGRITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtIntegrity));
                                    t_Cmd.Parameters[6].NumericScale = 0;
                                    t_Cmd.Parameters[6].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTCONYINUITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtConyinuity));
                                    t_Cmd.Parameters[7].NumericScale = 0;
                                    t_Cmd.Parameters[7].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("WORKGROUP", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_strWourkGroup));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("BICBANK", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 20, t_notification.bicbank));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CPTECOMPANY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, t_notification.cptecompany));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("NBRENTRY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_notification.nbrentry));
                                    t_Cmd.Parameters[11].NumericScale = 0;
                                    t_Cmd.Parameters[11].Precision = 16;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CREADATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, t_notification.creadate));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CPTECURRENCY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, t_notification.cptecurrency));


                                    t_Cmd.Execute(out recordsAffected, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                    for (int i = t_Cmd.Parameters.Count - 1; i >= 0; i--) t_Cmd.Parameters.Delete(i);

                                    // Same look-ahead, checked against the "notification_list"
                                    // path.
                                    reader.Read();
                                    if (string.Compare(reader.Path, "notification_list") == 0 && reader.TokenType.ToString() == "EndArray")
                                    {
                                        break;
                                    }


                                    t_notification = null;
                                    t_notification = new ImpNotification();
                                }

                            }
                        }

                        else if ((reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "message_list") | t_notstart)
                        {
                            t_notstart = false;
                            jsonProperty = "";
                            while (reader.Read())
                            {
                                if (string.Compare(reader.Path, "message_list") == 0 && reader.TokenType.ToString() == "EndArray") break;
                                if (!string.IsNullOrEmpty(jsonProperty))
                                {
                                    PropertyInfo t_PropertyInfo = t_message.GetType().GetProperty(jsonProperty);
                                    if (t_PropertyInfo != null)
                                    {
                                        if (Debug) Console.WriteLine("\t\tmessage_list -> PropertyName :[" + jsonProperty + "] Value :[" + reader.Value?.ToString() + "]");
                                        t_PropertyInfo.SetValue(t_message, Convert.ChangeType(reader.Value, t_PropertyInfo.PropertyType, CultureInfo.InvariantCulture));
                                        jsonProperty = "";
                                    }
                                    else
                                    {
                                        if (Debug) Console.WriteLine("\t\t" + jsonProperty + " does not exist for message_list level.");

                                    }

                                }
                                if (reader.TokenType.ToString() == "PropertyName") jsonProperty = reader.Value.ToString();
                                if (reader.TokenType.ToString() == "EndObject")
                                {
                                    if (Debug) Console.WriteLine("EndObject message_list");
                                    // Only the BIC, the message id and creadate get defaults here.
                                    // Unlike the other ids, an empty message id becomes "N/A"
                                    // because MESSAGEID is bound as text.
                                    if (string.IsNullOrEmpty(t_message.bicbank)) t_message.bicbank = "N/A";
                                    if (string.IsNullOrEmpty(t_message.messageid)) t_message.messageid = "N/A";
                                    if (t_message.creadate == new DateTime()) t_message.creadate = new DateTime(1970, 1, 1);

                                    // The column list has 12 placeholders and omits CPTECOMPANY
                                    // and CPTECURRENCY, so NBRENTRY is at index 10 rather than 11.
                                    t_Cmd.CommandText = "INSERT INTO DTSSTMTIMPRPT (IDJOB,IBANACCOUNTID,MESSAGEID,STATUS,ERROR,LOCALACCOUNTID,STMTINTEGRITY,STMTCONYINUITY,WORKGROUP,BICBANK,NBRENTRY,CREADATE) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)";
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob));
                                    // Message rows always store "N/A" in IBANACCOUNTID and
                                    // LOCALACCOUNTID, whatever the JSON contains.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, "N/A")); ;
                                    // MESSAGEID is bound as variable-length text of at most 35
                                    // characters, so no numeric scale or precision is set for
                                    // index 2.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("MESSAGEID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, t_message.messageid));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_message.status == "created" ? 1 : 0));
                                    t_Cmd.Parameters[3].NumericScale = 0;
                                    t_Cmd.Parameters[3].Precision = 5;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("ERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, int.MaxValue, t_message.error));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("LOCALACCOUNTID", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, "N/A"));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTINTEGRITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtIntegrity));
                                    t_Cmd.Parameters[6].NumericScale = 0;
                                    t_Cmd.Parameters[6].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("STMTCONYINUITY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_iStmtConyinuity));
                                    t_Cmd.Parameters[7].NumericScale = 0;
                                    t_Cmd.Parameters[7].Precision = 1;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("WORKGROUP", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_strWourkGroup));
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("BICBANK", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 20, t_message.bicbank));
                                    // Parameters[10] refers to this NBRENTRY parameter. Adding a
                                    // column before it shifts the index.
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("NBRENTRY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, t_message.nbrentry));
                                    t_Cmd.Parameters[10].NumericScale = 0;
                                    t_Cmd.Parameters[10].Precision = 16;
                                    t_Cmd.Parameters.Append(t_Cmd.CreateParameter("CREADATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, t_message.creadate));


                                    t_Cmd.Execute(out recordsAffected, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                    for (int i = t_Cmd.Parameters.Count - 1; i >= 0; i--) t_Cmd.Parameters.Delete(i);

                                    // Same look-ahead, checked against the "message_list" path.
                                    reader.Read();
                                    if (string.Compare(reader.Path, "message_list") == 0 && reader.TokenType.ToString() == "EndArray")
                                    {
                                        break;
                                    }


                                    t_message = null;
                                    t_message = new ImpMessage();
                                }

                            }
                        }
                        else
                        {
                            // Tokens outside the four arrays fill t_Root using the same
                            // pending-name scheme. A property that does not exist on Root is
                            // logged in Debug mode and otherwise ignored.
                            if (!string.IsNullOrEmpty(jsonProperty))
                            {
                                PropertyInfo t_PropertyInfo = t_Root.GetType().GetProperty(jsonProperty);
                                if (t_PropertyInfo != null)
                                {
                                    if (Debug) Console.WriteLine("\t\troot -> PropertyName :[" + jsonProperty + "] Value :[" + reader.Value?.ToString() + "]");
                                    // No culture is passed here, unlike the list branches, so
                                    // string-to-number or string-to-date conversion follows the
                                    // current thread culture.
                                    t_PropertyInfo.SetValue(t_Root, Convert.ChangeType(reader.Value, t_PropertyInfo.PropertyType));
                                    jsonProperty = "";
                                }
                                else
                                {
                                    if (Debug) Console.WriteLine("\t\t" + jsonProperty + " does not exist for root level.");

                                }

                            }
                            // A root-level name waits for its value on the next outer-loop pass.
                            // If that name is one of the four array names, the matching branch
                            // catches it first on this same token.
                            if (reader.TokenType.ToString() == "PropertyName") jsonProperty = reader.Value.ToString();
                        }
                    }
                }


                // Commits only after every array has been read and every row inserted, so a
                // failure at any point leaves none of this file's rows in the table.
                t_Cnnx.CommitTrans();

            }
            catch (Exception ex)
            {
                // The full diagnostic, with HResult and stack trace, goes only to the console in
                // Debug mode. The exception thrown below keeps just the message.
                string t_strErreur = "Record Imp Report error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]";
                if (Debug) Console.WriteLine(t_strErreur);

                if ((t_Cnnx != null) && (t_Cnnx.State == (int)ObjectStateEnum.adStateOpen))
                {
                    // Rolls back only if BeginTrans had run and returned a nesting level. The
                    // connection is closed here, and the finally block sees it as already closed.
                    if (t_Opentrans != 0) t_Cnnx.RollbackTrans();
                    t_Cnnx.Close();
                }
                // The caller receives a new Exception with the original message text; the original
                // exception type and stack trace are not passed on.
                throw new Exception(ex.Message);
            }
            finally
            {
                // The response file is deleted after a failure as well as after success, so it
                // stays on disk only in Debug mode.
                if (!Debug)
                {
                    if (File.Exists(p_strRespFile)) File.Delete(p_strRespFile);
                }

                // Fermeture des ressources
                if ((t_Cnnx != null) && (t_Cnnx.State == (int)ObjectStateEnum.adStateOpen)) t_Cnnx.Close();


            }


        }

    }

}

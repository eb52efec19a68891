/*
 * Streams a JSON statement file token by token, fills report, balance, entry, charge and interest
 * objects by reflection, and loads each report into the database inside its own transaction. For
 * every Report array element, parsing writes one SQL statement per balance, entry and sub-record
 * into a temporary file. At the report's end that file is replayed, with report and entry ids put
 * in place of their placeholders. Each report is appended to a JSON summary file as created or
 * rejected, and a failing report is rolled back and skipped without stopping the rest. Root-level
 * values outside the array only matter when no report was read at all.
 */
using System;
using System.IO;
using System.Text;
using System.Collections;
using System.Collections.Generic;
using UMAPILib;
using System.Globalization;
using Newtonsoft.Json;
using System.Reflection;
using ADODB;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Reads the JSON file named by p_hashParams["STMTOUTFILE"] and writes a JSON summary to
        /// p_strReportFile. p_hashParams must also hold "IDJOB", used to name the temporary SQL
        /// file, and "STMTMODE" as a boxed int, since it is cast with (int); 0, 1 and 2 select
        /// m_ReplaceRpt, m_AddRpt or m_ErrorRpt. The connection string and its kind come from DsnFi
        /// and DsnFiType. Errors inside one report are caught and reported; any other error rolls
        /// back the open transaction and is rethrown as a new exception carrying only the message.
        /// </summary>
        private void m_RunJsonToDatabaseIntraday(Hashtable p_hashParams, string p_strReportFile)
        {
            // One connection and one command serve every statement of the run, so the command's
            // parameter collection has to be emptied after each statement before the next one
            // appends its own.
            ADODB.Connection adoCnx = new ADODB.Connection();
            ADODB.Command adoCmd = new ADODB.Command();

            // Reused for each query that returns rows; its value is read right after the Execute
            // that set it.
            ADODB.Recordset adoRst = null;

            // oStream receives the JSON summary for the whole run; oStreamSql receives the
            // generated SQL for the current report only and is null between a report's end and the
            // creation of the next writer.
            StreamWriter oStream = null;
            StreamWriter oStreamSql = null;

            // Report being parsed; replaced by a new instance after each report, whether it was
            // written or rejected.
            Report oReport = new Report();

            // Closing balance of the current report, taken from the last Balance whose BalanceType
            // is CLAV and reset at each report start. A default DateTime in oBalanceDate means no
            // such balance was seen, and the balance update at report end is then skipped.
            decimal oBalanceAmount = 0;
            bool oBalanceCreditIndicator = true;
            DateTime oBalanceDate = new DateTime();

            // Root collects top-level properties found outside the Report array; its ErrorCode,
            // ErrorMessage and ErrorString are only consulted when no report at all was read.
            Root r = new Root();
            // Working buffers for the entry being parsed. Entry-level charges and interest go
            // straight to their lists. Charges and interest under an EntryDetails object are first
            // gathered in the two detail lists, then moved into the dictionaries under that
            // detail's hash code, so they can be written right after their own detail.
            List<EntryDetailsRpt> lstEntryDetails = new List<EntryDetailsRpt>();
            Dictionary<int, List<EntryDetailsChargesRpt>> dicEntryDetailsCharges = new Dictionary<int, List<EntryDetailsChargesRpt>>();
            Dictionary<int, List<EntryDetailsInterestRpt>> dicEntryDetailsInterest = new Dictionary<int, List<EntryDetailsInterestRpt>>();
            List<EntryChargesRpt> lstEntryCharges = new List<EntryChargesRpt>();
            List<EntryInterestRpt> lstEntryInerest = new List<EntryInterestRpt>();
            List<EntryDetailsChargesRpt> lstEntryDetailsCharges = new List<EntryDetailsChargesRpt>();
            List<EntryDetailsInterestRpt> lstEntryDetailsInterest = new List<EntryDetailsInterestRpt>();

            // Passed as the out records-affected argument of each Execute call.
            object l_oMissing = Type.Missing;

            // iTranId holds the value returned by BeginTrans and is reset to 0 after commit or
            // rollback, so a nonzero value tells both catch blocks that a transaction is open.
            // iNbrRecordsWritten and iNbrRecordsNotWritten count created and rejected reports for
            // the summary and decide where commas go.
            int iTranId = 0;
            int iNbrRecordsWritten = 0;
            int iNbrRecordsNotWritten = 0;
            // Index of the next Report array element to recognise; the outer loop matches the path
            // "Report[" + iRptCnt + "]", so starting at 0 matches Report[0].
            int iRptCnt = 0;

            // Set once a report's closing EndObject has been reached; the per-report catch uses it
            // to decide whether the rest of the report must still be read to reach its end.
            bool blnReportEndParsing = false;

            // Temporary SQL file reused for every report: with IDJOB 42 it is 42_request.out in
            // the user temp folder. Each report overwrites it, and it is deleted at the end unless
            // Debug is set.
            string p_strReportFileSql = System.IO.Path.GetTempPath() + p_hashParams["IDJOB"].ToString() + "_request.out";

            try
            {
                // Created before the connection opens, so a failure to open the database still
                // leaves a writer for finally to close.
                oStream = new StreamWriter(p_strReportFile);

                // Client-side cursors; when DsnFiType is 1, reads are also made at
                // read-uncommitted isolation.
                adoCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
                if (DsnFiType == 1) adoCnx.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted;
                adoCnx.Open(DsnFi, "", "", -1);
                adoCmd.ActiveConnection = adoCnx;

                // Opens the summary object and its report_list array. Each report appends one
                // element through m_GenRpt, and the array and counters are closed after the input
                // is read, giving for example: {"report_list": [..., ...],"nbrstmtcreated": "2",
                // "nbrstmtrejected": "1", "mode": "1"}.
                oStream.Write(@"{""report_list"": [");

                JsonSerializer serializer = new JsonSerializer();

                // File.Open with FileMode.Open throws if the input file is absent, which reaches
                // the outer catch before any report is processed. The reader is forward-only, so
                // tokens consumed by a nested loop below are never seen by the loops that enclose
                // it.
                using (FileStream s = File.Open(p_hashParams["STMTOUTFILE"].ToString(), FileMode.Open))
                using (StreamReader sr = new StreamReader(s))
                using (JsonTextReader reader = new JsonTextReader(sr))
                {
                    // Pending root-level property name: set on a PropertyName token and applied to
                    // the next value token in the else branch at the bottom of the loop.
                    string propertyRootName = "";
                    while (reader.Read())
                    {
                        // Start of the report whose index equals iRptCnt. The counter is advanced
                        // at once so that the outer loop later recognises the next element, such
                        // as Report[1] after Report[0], for instance when a failed report returns
                        // control here.
                        if (string.Compare(reader.Path, "Report[" + iRptCnt.ToString() + "]") == 0 && reader.TokenType.ToString() == "StartObject")
                        {
                            try
                            {
                                //must be reset at each new statement
                                iRptCnt++;
                                oBalanceAmount = 0;
                                oBalanceCreditIndicator = true;
                                oBalanceDate = new DateTime();

                                blnReportEndParsing = false;

                                decimal dSumAmount = 0;

                                // Null on the first report and after a failed one; after a
                                // successful report that is followed by another, the writer was
                                // already recreated at that report's end. Passing false truncates
                                // whatever the previous report left in the file.
                                if (oStreamSql == null) oStreamSql = new StreamWriter(p_strReportFileSql, false);

                                // Pending report-level property name, applied to the value token
                                // read on the next iteration.
                                string propertyName = "";

                                while (reader.Read())
                                {
                                    // Advances the counter when the start of Report[iRptCnt] is
                                    // read inside this loop rather than by the outer loop.
                                    if (string.Compare(reader.Path, "Report[" + iRptCnt.ToString() + "]") == 0 && reader.TokenType.ToString() == "StartObject")
                                        iRptCnt++;

                                    // End of the Report array leaves the per-report loop; a report
                                    // whose closing EndObject was handled breaks out further down
                                    // on the same condition.
                                    if (string.Compare(reader.Path, "Report") == 0 && reader.TokenType.ToString() == "EndArray")
                                    {
                                        break;
                                    }

                                    // Assignment pattern used at every level: a PropertyName token
                                    // stores the name, and on the next token its value is
                                    // converted with Convert.ChangeType under the invariant
                                    // culture and assigned to the property of the same name. For
                                    // example, the tokens AccountCurrency then "USD" set
                                    // oReport.AccountCurrency to "USD". Entry, Charges and
                                    // Interest are excluded because their values are arrays parsed
                                    // by dedicated branches. A JSON null for a value-type property
                                    // makes ChangeType throw, which rejects the report through the
                                    // catch.
                                    if (!string.IsNullOrEmpty(propertyName) && propertyName != "Entry" && propertyName != "Charges" && propertyName != "Interest")
                                    {
                                        PropertyInfo prop = oReport.GetType().GetProperty(propertyName);
                                        // When no property matches, the name is kept, and each
                                        // following token logs the miss again until another
                                        // PropertyName token replaces it.
                                        if (prop != null)
                                        {
                                            if (Debug) Console.WriteLine("\t\tReport -> PropertyName :[" + propertyName + "] Value :[" + reader.Value + "]");
                                            prop.SetValue(oReport, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                            propertyName = "";
                                        }
                                        else
                                        {
                                            if (Debug) Console.WriteLine("\t\t" + propertyName + " does not exist for Report level.");
                                        }
                                    }

                                    // Captured after the assignment check, so the check on the
                                    // next iteration sees the value token and not the name itself.
                                    if (reader.TokenType.ToString() == "PropertyName") propertyName = reader.Value.ToString();

                                    // Balance is an array of objects; this loop consumes it up to
                                    // its EndArray and builds one Balance per object.
                                    if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "Balance")
                                    {
                                        Balance oBalance = new Balance();

                                        string propertyChildName = "";

                                        while (reader.Read())
                                        {
                                            if (!string.IsNullOrEmpty(propertyChildName))
                                            {
                                                PropertyInfo prop = oBalance.GetType().GetProperty(propertyChildName);
                                                if (prop != null)
                                                {
                                                    if (Debug) Console.WriteLine("\t\tBalance -> PropertyName :[" + propertyChildName + "] Value :[" + reader.Value + "]");
                                                    prop.SetValue(oBalance, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                    propertyChildName = "";
                                                }
                                                else
                                                {
                                                    if (Debug) Console.WriteLine("\t\t" + propertyChildName + " does not exist for Entry level.");
                                                }
                                            }

                                            if (reader.TokenType.ToString() == "PropertyName") propertyChildName = reader.Value.ToString();

                                            // End of one balance object. SQL is written for every
                                            // balance whatever its type, while only CLAV balances
                                            // update the tracked closing balance, so with two CLAV
                                            // balances the second one's amount, indicator and date
                                            // are kept.
                                            if (reader.TokenType.ToString() == "EndObject")
                                            {
                                                if (Debug) Console.WriteLine("EndObject Balance");

                                                //Balance - Record the latest Balance only
                                                if (!string.IsNullOrEmpty(oBalance.BalanceType) && string.Compare(oBalance.BalanceType, "CLAV", true) == 0)    //CLAV
                                                {
                                                    oBalanceAmount = oBalance.BalanceAmount;
                                                    oBalanceCreditIndicator = oBalance.BalanceCreditIndicator;
                                                    oBalanceDate = oBalance.BalanceDatetime;
                                                }
                                                oStreamSql.Write(m_GetSqlForBalance(oBalance));

                                                // A fresh object for the next element, so properties
                                                // missing from it don't inherit values from the
                                                // previous balance.
                                                oBalance = null; oBalance = new Balance();

                                                // Reads the token after the object: EndArray ends
                                                // the balance list; otherwise it is the StartObject
                                                // of the next element, which needs no handling.
                                                reader.Read();
                                                if (reader.TokenType.ToString() == "EndArray")
                                                {
                                                    break;
                                                }
                                            }
                                        }

                                    }

                                    // Entry is an array of entry objects. Each may hold Interest,
                                    // Charges and EntryDetails arrays, which the nested branches
                                    // consume before the entry's own EndObject arrives.
                                    if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "Entry")
                                    {
                                        // oEntry collects the scalar entry properties and is
                                        // written to the SQL file when the entry's EndObject
                                        // arrives.
                                        EntryRpt oEntry = new EntryRpt();

                                        string propertyChildName = "";
                                        // Details left from a previous entry list are discarded
                                        // before the first entry is read.
                                        lstEntryDetails.Clear();

                                        while (reader.Read())
                                        {
                                            // EntryDetails is excluded because its value is the
                                            // nested array handled further down.
                                            if (!string.IsNullOrEmpty(propertyChildName) && propertyChildName != "EntryDetails")
                                            {
                                                PropertyInfo prop = oEntry.GetType().GetProperty(propertyChildName);
                                                if (prop != null)
                                                {
                                                    if (Debug) Console.WriteLine("\t\tEntry -> PropertyName :[" + propertyChildName + "] Value :[" + reader.Value + "]");
                                                    prop.SetValue(oEntry, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                    propertyChildName = "";
                                                }
                                                else
                                                {
                                                    if (Debug) Console.WriteLine("\t\t" + propertyChildName + " does not exist for Entry level.");
                                                }
                                            }

                                            if (reader.TokenType.ToString() == "PropertyName") propertyChildName = reader.Value.ToString();

                                            // Entry-level Interest array; each closed object is
                                            // added to lstEntryInerest and written after all of
                                            // the entry's details.
                                            if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "Interest")
                                            {
                                                EntryInterestRpt oEntryInterest = new EntryInterestRpt();
                                                string propertyEntryInterestName = "";

                                                while (reader.Read())
                                                {

                                                    if (!string.IsNullOrEmpty(propertyChildName))
                                                    {
                                                        PropertyInfo prop = oEntryInterest.GetType().GetProperty(propertyEntryInterestName);
                                                        if (prop != null)
                                                        {
                                                            if (Debug) Console.WriteLine("\t\tInterest -> PropertyName :[" + propertyEntryInterestName + "] Value :[" + reader.Value + "]");
                                                            prop.SetValue(oEntryInterest, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                            propertyEntryInterestName = "";
                                                        }
                                                        else
                                                        {
                                                            if (Debug) Console.WriteLine("\t\t" + propertyEntryInterestName + " does not exist for Interest level.");
                                                        }
                                                    }

                                                    if (reader.TokenType.ToString() == "PropertyName") propertyEntryInterestName = reader.Value.ToString();

                                                    // Each EndObject closes one interest object; reading
                                                    // one more token tells whether another element
                                                    // follows or the array has ended.
                                                    if (reader.TokenType.ToString() == "EndObject")
                                                    {
                                                        if (Debug) Console.WriteLine("EndObject Interest");
                                                        lstEntryInerest.Add(oEntryInterest);

                                                        oEntryInterest = null; oEntryInterest = new EntryInterestRpt();

                                                        reader.Read();
                                                        if (reader.TokenType.ToString() == "EndArray")
                                                        {
                                                            break;
                                                        }
                                                    }
                                                }

                                            }

                                            // Entry-level Charges array, collected in
                                            // lstEntryCharges the same way and written after the
                                            // entry's details.
                                            if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "Charges")
                                            {
                                                EntryChargesRpt oEntryCharges = new EntryChargesRpt();
                                                string propertyEntryChargesName = "";

                                                while (reader.Read())
                                                {

                                                    if (!string.IsNullOrEmpty(propertyChildName))
                                                    {
                                                        PropertyInfo prop = oEntryCharges.GetType().GetProperty(propertyEntryChargesName);
                                                        if (prop != null)
                                                        {
                                                            if (Debug) Console.WriteLine("\t\tCharges -> PropertyName :[" + propertyEntryChargesName + "] Value :[" + reader.Value + "]");
                                                            prop.SetValue(oEntryCharges, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                            propertyEntryChargesName = "";
                                                        }
                                                        else
                                                        {
                                                            if (Debug) Console.WriteLine("\t\t" + propertyEntryChargesName + " does not exist for Charges level.");
                                                        }
                                                    }

                                                    if (reader.TokenType.ToString() == "PropertyName") propertyEntryChargesName = reader.Value.ToString();

                                                    if (reader.TokenType.ToString() == "EndObject")
                                                    {
                                                        if (Debug) Console.WriteLine("EndObject Charges");
                                                        lstEntryCharges.Add(oEntryCharges);

                                                        oEntryCharges = null; oEntryCharges = new EntryChargesRpt();

                                                        reader.Read();
                                                        if (reader.TokenType.ToString() == "EndArray")
                                                        {
                                                            break;
                                                        }
                                                    }
                                                }

                                            }

                                            // EntryDetails array; each detail may carry its own
                                            // Interest and Charges arrays, which are gathered in
                                            // lstEntryDetailsInterest and lstEntryDetailsCharges
                                            // while that detail is open.
                                            if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "EntryDetails")
                                            {
                                                EntryDetailsRpt oEntryDetails = new EntryDetailsRpt();
                                                string propertyEntryDetailsName = "";

                                                while (reader.Read())
                                                {

                                                    if (!string.IsNullOrEmpty(propertyChildName))
                                                    {
                                                        PropertyInfo prop = oEntryDetails.GetType().GetProperty(propertyEntryDetailsName);
                                                        if (prop != null)
                                                        {
                                                            if (Debug) Console.WriteLine("\t\tEntryDetails -> PropertyName :[" + propertyEntryDetailsName + "] Value :[" + reader.Value + "]");
                                                            prop.SetValue(oEntryDetails, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                            propertyEntryDetailsName = "";
                                                        }
                                                        else
                                                        {
                                                            if (Debug) Console.WriteLine("\t\t" + propertyEntryDetailsName + " does not exist for EntryDetails level.");
                                                        }
                                                    }

                                                    if (reader.TokenType.ToString() == "PropertyName") propertyEntryDetailsName = reader.Value.ToString();

                                                    // Interest nested under a detail, kept apart from
                                                    // entry-level interest so it can be written right
                                                    // after its own detail.
                                                    if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "Interest")
                                                    {
                                                        EntryDetailsInterestRpt oEntryDetailsInterest = new EntryDetailsInterestRpt();
                                                        string propertyEntryDetailsInterestName = "";

                                                        while (reader.Read())
                                                        {
                                                            if (!string.IsNullOrEmpty(propertyChildName))
                                                            {
                                                                PropertyInfo prop = oEntryDetailsInterest.GetType().GetProperty(propertyEntryDetailsInterestName);
                                                                if (prop != null)
                                                                {
                                                                    if (Debug) Console.WriteLine("\t\tEntryDetails\\Interest -> PropertyName :[" + propertyEntryDetailsInterestName + "] Value :[" + reader.Value + "]");
                                                                    prop.SetValue(oEntryDetailsInterest, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                                    propertyEntryDetailsInterestName = "";
                                                                }
                                                                else
                                                                {
                                                                    if (Debug) Console.WriteLine("\t\t" + propertyEntryDetailsInterestName + " does not exist for EntryDetails\\Interest level.");
                                                                }
                                                            }

                                                            if (reader.TokenType.ToString() == "PropertyName") propertyEntryDetailsInterestName = reader.Value.ToString();

                                                            if (reader.TokenType.ToString() == "EndObject")
                                                            {
                                                                if (Debug) Console.WriteLine("EndObject EntryDetails\\Interest");
                                                                lstEntryDetailsInterest.Add(oEntryDetailsInterest);

                                                                oEntryDetailsInterest = null; oEntryDetailsInterest = new EntryDetailsInterestRpt();

                                                                reader.Read();
                                                                if (reader.TokenType.ToString() == "EndArray")
                                                                {
                                                                    break;
                                                                }
                                                            }
                                                        }
                                                    }

                                                    // Charges nested under a detail, collected in
                                                    // lstEntryDetailsCharges until the detail closes.
                                                    if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "Charges")
                                                    {
                                                        EntryDetailsChargesRpt oEntryDetailsCharges = new EntryDetailsChargesRpt();
                                                        string propertyEntryDetailsChargesName = "";

                                                        while (reader.Read())
                                                        {

                                                            if (!string.IsNullOrEmpty(propertyChildName))
                                                            {
                                                                PropertyInfo prop = oEntryDetailsCharges.GetType().GetProperty(propertyEntryDetailsChargesName);
                                                                if (prop != null)
                                                                {
                                                                    if (Debug) Console.WriteLine("\t\tCharges -> PropertyName :[" + propertyEntryDetailsChargesName + "] Value :[" + reader.Value + "]");
                                                                    prop.SetValue(oEntryDetailsCharges, Convert.ChangeType(reader.Value, prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                                                                    propertyEntryDetailsChargesName = "";
                                                                }
                                                                else
                                                                {
                                                                    if (Debug) Console.WriteLine("\t\t" + propertyEntryDetailsChargesName + " does not exist for Charges level.");
                                                                }
                                                            }

                                                            if (reader.TokenType.ToString() == "PropertyName") propertyEntryDetailsChargesName = reader.Value.ToString();

                                                            if (reader.TokenType.ToString() == "EndObject")
                                                            {
                                                                if (Debug) Console.WriteLine("EndObject Charges");
                                                                lstEntryDetailsCharges.Add(oEntryDetailsCharges);

                                                                oEntryDetailsCharges = null; oEntryDetailsCharges = new EntryDetailsChargesRpt();

                                                                reader.Read();
                                                                if (reader.TokenType.ToString() == "EndArray")
                                                                {
                                                                    break;
                                                                }
                                                            }
                                                        }

                                                    }

                                                    // End of one detail. The nested lists are copied
                                                    // into new lists before being cleared, because the
                                                    // same two lists are reused for the next detail.
                                                    // Both dictionaries are keyed by the detail's
                                                    // GetHashCode, and Dictionary.Add throws on a key
                                                    // already present, which would reject the report
                                                    // through the catch. A detail with no nested records
                                                    // still gets an empty list under its key.
                                                    if (reader.TokenType.ToString() == "EndObject")
                                                    {
                                                        if (Debug) Console.WriteLine("EndObject EntryDetails");
                                                        lstEntryDetails.Add(oEntryDetails);
                                                        dicEntryDetailsCharges.Add(oEntryDetails.GetHashCode(), new List<EntryDetailsChargesRpt>(lstEntryDetailsCharges));
                                                        lstEntryDetailsCharges.Clear();
                                                        dicEntryDetailsInterest.Add(oEntryDetails.GetHashCode(), new List<EntryDetailsInterestRpt>(lstEntryDetailsInterest));
                                                        lstEntryDetailsInterest.Clear();

                                                        oEntryDetails = null; oEntryDetails = new EntryDetailsRpt();

                                                        reader.Read();
                                                        if (reader.TokenType.ToString() == "EndArray")
                                                        {
                                                            break;
                                                        }
                                                    }
                                                }

                                            }

                                            // End of the entry itself: sub-array objects are
                                            // closed inside their own loops, which read past their
                                            // EndObject, so an EndObject seen here belongs to the
                                            // entry.
                                            if (reader.TokenType.ToString() == "EndObject")
                                            {
                                                //ENTRY
                                                oReport.ReportNbrEntry = oReport.ReportNbrEntry + 1;

                                                if (Debug) Console.WriteLine("EndObject Entry");

                                                dSumAmount += (oEntry.Amount * (oEntry.CreditIndicator == true ? 1 : -1));

                                                // SQL order for one entry: the entry line, then each
                                                // detail followed by that detail's charges and
                                                // interest, then entry-level charges, then
                                                // entry-level interest. The replay at report end
                                                // depends on the entry line coming first, because it
                                                // supplies the id placed into the lines that follow.
                                                oStreamSql.Write(m_GetSqlForEntry(oEntry));
                                                foreach (EntryDetailsRpt e in lstEntryDetails)
                                                {
                                                    oStreamSql.Write(m_GetSqlForEntryDetails(e));

                                                    // Each detail's lists are removed from the
                                                    // dictionaries once written, so the dictionaries are
                                                    // empty again when the next entry starts.
                                                    if (dicEntryDetailsCharges.Count > 0)
                                                    {
                                                        foreach (EntryDetailsChargesRpt cDetails in dicEntryDetailsCharges[e.GetHashCode()])
                                                        {
                                                            oStreamSql.Write(m_GetSqlForEntryDetailsCharges(cDetails));
                                                        }

                                                        dicEntryDetailsCharges[e.GetHashCode()].Clear();
                                                        dicEntryDetailsCharges.Remove(e.GetHashCode());
                                                    }
                                                    if (dicEntryDetailsInterest.Count > 0)
                                                    {
                                                        foreach (EntryDetailsInterestRpt iDetails in dicEntryDetailsInterest[e.GetHashCode()])
                                                        {
                                                            oStreamSql.Write(m_GetSqlForEntryDetailsInterest(iDetails));
                                                        }

                                                        dicEntryDetailsInterest[e.GetHashCode()].Clear();
                                                        dicEntryDetailsInterest.Remove(e.GetHashCode());
                                                    }
                                                }
                                                // Buffers are cleared after writing so the next
                                                // entry starts empty.
                                                lstEntryDetails.Clear();
                                                foreach (EntryChargesRpt c in lstEntryCharges)
                                                {
                                                    oStreamSql.Write(m_GetSqlForEntryCharges(c));
                                                }
                                                lstEntryCharges.Clear();
                                                foreach (EntryInterestRpt i in lstEntryInerest)
                                                {
                                                    oStreamSql.Write(m_GetSqlForEntryInterest(i));
                                                }
                                                lstEntryInerest.Clear();

                                                oEntry = null; oEntry = new EntryRpt();

                                                // Token after the entry object: EndArray ends the
                                                // entry list; otherwise it is the next entry's
                                                // StartObject.
                                                reader.Read();
                                                if (reader.TokenType.ToString() == "EndArray")
                                                {
                                                    break;
                                                }
                                            }
                                        }

                                    }


                                    // End of the report object; sub-arrays are consumed in their
                                    // own loops, so this EndObject closes the report. Everything
                                    // from here up to CommitTrans works from the SQL file written
                                    // so far and runs in a single transaction.
                                    if (reader.TokenType.ToString() == "EndObject")
                                    {
                                        //REPORT

                                        blnReportEndParsing = true;

                                        int iRptId = 0;

                                        if (Debug) Console.WriteLine("EndObject Report");

                                        // The SQL file is closed here so it can be reopened for
                                        // reading further down.
                                        if (oStreamSql != null)
                                        {
                                            oStreamSql.Close(); oStreamSql.Dispose(); oStreamSql = null;
                                        }

                                        // A missing or blank currency defaults to EUR, so the
                                        // currency upper-cased and bound below is never blank.
                                        if (string.IsNullOrWhiteSpace(oReport.AccountCurrency)) oReport.AccountCurrency = "EUR";

                                        // BeginTrans returns a nonzero nesting level, stored so
                                        // the catch blocks know a rollback is needed.
                                        iTranId = adoCnx.BeginTrans();
                                        // STMTMODE picks the report-level handling, and any other
                                        // value calls none of the three. Only m_AddRpt receives
                                        // iRptId by reference.
                                        if ((int)p_hashParams["STMTMODE"] == 0)
                                        {
                                            m_ReplaceRpt(ref adoCmd, oReport);
                                        }
                                        else if ((int)p_hashParams["STMTMODE"] == 1)
                                        {
                                            m_AddRpt(ref adoCmd, oReport, ref iRptId);
                                        }
                                        else if ((int)p_hashParams["STMTMODE"] == 2)
                                        {
                                            m_ErrorRpt(ref adoCmd, oReport);
                                        }

                                        //MANAGE REFERENTIAL
                                        string strReportBICAccountChild = oReport.ReportAccountOwner;
                                        string strReportBICAccountChildOrg = oReport.ReportBICAccount;
                                        // m_ManageReferential receives the account owner and BIC
                                        // by reference and may replace either; the results are
                                        // written back onto the report below.
                                        m_ManageReferential(ref strReportBICAccountChild, ref strReportBICAccountChildOrg, oReport.ReportLocalAccountId, oReport.AccountCurrency, ref adoCmd);

                                        // A BIC of eight characters or fewer gets XXX appended,
                                        // and longer values are kept as they are. An 8-character
                                        // code such as ABCDEFGH becomes ABCDEFGHXXX (11) and
                                        // passes the check below, while a 9- or 10-character
                                        // value, or a 7-character one that grows to 10, fails it
                                        // and rejects the report.
                                        strReportBICAccountChildOrg = ((strReportBICAccountChildOrg.Length > 8) ? strReportBICAccountChildOrg : strReportBICAccountChildOrg + "XXX");

                                        oReport.ReportAccountOwner = strReportBICAccountChild;
                                        oReport.ReportBICAccount = strReportBICAccountChildOrg;

                                        // The exception goes to the per-report catch, which rolls
                                        // back the transaction opened above.
                                        if (oReport.ReportBICAccount.Length != 11) throw new Exception("BIC Account inccorect");

                                        // When iRptId is still 0 here, the report id comes from
                                        // the SQL built by m_GetSqlForRpt. With DsnFiType 1 the
                                        // statement returns IDRPT as a result column; otherwise it
                                        // is bound to an output parameter named IDRPT and read
                                        // after execution.
                                        if (iRptId == 0)
                                        {
                                            if (DsnFiType == 1)
                                            {
                                                adoCmd.CommandText = m_GetSqlForRpt(oReport, ref adoCmd);
                                                adoRst = adoCmd.Execute(out l_oMissing, Missing.Value, -1);
                                                iRptId = (int)adoRst["IDRPT"];
                                            }
                                            else
                                            {
                                                adoCmd.CommandText = m_GetSqlForRpt(oReport, ref adoCmd);
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("IDRPT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamOutput, 0, Missing.Value));
                                                adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                iRptId = (int)adoCmd.Parameters["IDRPT"].Value;
                                            }

                                            // Parameters are deleted from the end so the remaining
                                            // indexes stay valid, leaving the shared command empty
                                            // for the next statement.
                                            for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--)
                                                adoCmd.Parameters.Delete(i);
                                        }

                                        // Looks up the account row in DTSPAYCPTE by
                                        // ReportLocalAccountId. If none exists, it is inserted
                                        // with the values from m_ManageReferential; if it exists,
                                        // its stored currency, VPNAME and CODEAGENCE are kept for
                                        // the comparisons below.
                                        bool blnCreatePayCpte = false;

                                        string strReportCurrencyChildDB = "";
                                        string strReportCurrencyChildNameDB = "";
                                        string strReportCurrencyChildBICAccountDB = "";

                                        // Upper-cased so a report currency of usd compares equal
                                        // to a stored USD, since the string comparisons below are
                                        // case-sensitive.
                                        string strReportCurrencyChild = oReport.AccountCurrency.ToUpper();
                                        adoCmd.CommandText = "SELECT DEVISE,VPNAME,CODEAGENCE FROM DTSPAYCPTE WHERE COMPTE = ?";
                                        adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                        adoRst = adoCmd.Execute(out l_oMissing, Missing.Value, -1);
                                        // Deleted by name right after use, so the command is empty
                                        // for the next statement.
                                        adoCmd.Parameters.Delete("COMPTE");

                                        // EOF right after execution means no row exists for the
                                        // account, so it is marked for creation.
                                        if (!adoRst.EOF)
                                        {
                                            strReportCurrencyChildDB = (string)adoRst["DEVISE"];
                                            strReportCurrencyChildNameDB = (string)adoRst["VPNAME"];
                                            strReportCurrencyChildBICAccountDB = (string)adoRst["CODEAGENCE"];
                                        }
                                        else
                                        {
                                            blnCreatePayCpte = true;
                                        }
                                        adoRst.Close(); adoRst = null;

                                        if (blnCreatePayCpte)
                                        {
                                            // New account: the literal columns receive fixed
                                            // values, ACTIONUSER is set to $SYSTEM$, and
                                            // NOM_COMPTE also takes the local account id.
                                            adoCmd.CommandText = "INSERT INTO DTSPAYCPTE(COMPTE, NOM_COMPTE, CODEAGENCE, DEVISE, VPNAME, COMPTE_ACTIF, NON_CONTROLE, CPTEFILEECLATE, CPTECOPYBD, AS_TRANSITION_CPTE, ACTIONUSER) VALUES(?,?,?,?,?,1,0,0,0,0,'$SYSTEM$')";
                                            adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                            adoCmd.Parameters.Append(adoCmd.CreateParameter("NOM_COMPTE", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, oReport.ReportLocalAccountId));
                                            adoCmd.Parameters.Append(adoCmd.CreateParameter("CODEAGENCE", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, strReportBICAccountChildOrg));
                                            adoCmd.Parameters.Append(adoCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, strReportCurrencyChild));
                                            adoCmd.Parameters.Append(adoCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, strReportBICAccountChild));
                                            adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                            for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);
                                        }
                                        else
                                        {
                                            // Stored values are trimmed at the end before
                                            // comparing, so trailing spaces in the stored VPNAME
                                            // or CODEAGENCE don't trigger an update; the row is
                                            // updated only when either value differs.
                                            if (string.Compare(strReportCurrencyChildNameDB.TrimEnd(), strReportBICAccountChild) != 0 || string.Compare(strReportCurrencyChildBICAccountDB.TrimEnd(), strReportBICAccountChildOrg) != 0)
                                            {
                                                adoCmd.CommandText = "UPDATE DTSPAYCPTE SET VPNAME = ?, CODEAGENCE = ? WHERE COMPTE = ?";
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, strReportBICAccountChild));
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("CODEAGENCE", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, strReportBICAccountChildOrg));
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                                adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                                for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);
                                            }

                                            // Existing account whose stored currency differs from
                                            // the report currency: a DTSPAYCPTE_CURRENCY row for
                                            // the pair is created only if the count query finds
                                            // none, so a second report in that currency for the
                                            // same account inserts nothing.
                                            if (string.Compare(strReportCurrencyChildDB, strReportCurrencyChild) != 0)
                                            {
                                                bool blnCreateCpteDevice = false;
                                                adoCmd.CommandText = "SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE COMPTE = ? AND DEVISE = ?";
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, strReportCurrencyChild));
                                                adoRst = adoCmd.Execute(out l_oMissing, Missing.Value, -1);

                                                adoCmd.Parameters.Delete("COMPTE");
                                                adoCmd.Parameters.Delete("DEVISE");

                                                if ((int)adoRst["CNT"] == 0) blnCreateCpteDevice = true;
                                                adoRst.Close(); adoRst = null;

                                                if (blnCreateCpteDevice)
                                                {
                                                    adoCmd.CommandText = "INSERT INTO DTSPAYCPTE_CURRENCY(COMPTE, DEVISE) VALUES (?,?)";
                                                    adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                                    adoCmd.Parameters.Append(adoCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, strReportCurrencyChild));
                                                    adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                                    for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);
                                                }
                                            }

                                        }

                                        // Replays the SQL file for this report. iIDEntryTemp holds
                                        // the id of the last entry inserted. The three builders
                                        // collect statements for that entry, each followed by a
                                        // semicolon, until the next balance or entry line, or the
                                        // end of the file, flushes them as blocks.
                                        int iIDEntryTemp = 0;
                                        StringBuilder sbCurrentEntry = new StringBuilder(2048);
                                        StringBuilder sbCurrentEntryCharges = new StringBuilder(2048);
                                        StringBuilder sbCurrentEntryInterest = new StringBuilder(2048);

                                        using (StreamReader oReaderSql = new StreamReader(p_strReportFileSql))
                                        {
                                            while (!oReaderSql.EndOfStream)
                                            {
                                                // Line kinds are told apart by prefix. Balance
                                                // inserts run at once with $$IDRPT$$ replaced by the
                                                // report id. Entry inserts also run at once and
                                                // yield a new entry id. Every other line is buffered
                                                // with $$IDENTRY$$ replaced by the current entry id.
                                                var strSqlLine = oReaderSql.ReadLine();
                                                // The balance insert runs before the pending blocks
                                                // are flushed; those blocks still belong to the
                                                // previous entry, because their $$IDENTRY$$ was
                                                // replaced when they were buffered.
                                                if (strSqlLine.StartsWith("INSERT INTO DTSACCTRPT_BALANCE "))
                                                {
                                                    //BALANCE
                                                    adoCmd.CommandText = strSqlLine.Replace("$$IDRPT$$", iRptId.ToString());
                                                    adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                                    //ENTRY
                                                    if (sbCurrentEntry.Length > 0)
                                                    {
                                                        // The entry block is the only one of the three
                                                        // prefixed with a DECLARE, so its statements can
                                                        // refer to the declared item: a table variable when
                                                        // DsnFiType is 1, otherwise a NUMBER(16) variable.
                                                        // Flush order is entry block, then charges, then
                                                        // interest.
                                                        adoCmd.CommandText = (DsnFiType == 1 ? "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n" : "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n") +
                                                                            "BEGIN\r\n" + sbCurrentEntry.ToString() + "\r\nEND;";
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        sbCurrentEntry.Clear();
                                                    }

                                                    //CHARGES
                                                    if (sbCurrentEntryCharges.Length > 0)
                                                    {
                                                        adoCmd.CommandText = "BEGIN\r\n" + sbCurrentEntryCharges.ToString() + "\r\nEND;";
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        sbCurrentEntryCharges.Clear();
                                                    }

                                                    //INTEREST
                                                    if (sbCurrentEntryInterest.Length > 0)
                                                    {
                                                        adoCmd.CommandText = "BEGIN\r\n" + sbCurrentEntryInterest.ToString() + "\r\nEND;";
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        sbCurrentEntryInterest.Clear();
                                                    }

                                                }
                                                else if (strSqlLine.StartsWith("INSERT INTO DTSACCTRPT_ENTRY "))
                                                {
                                                    //ENTRY
                                                    if (sbCurrentEntry.Length > 0)
                                                    {
                                                        // Flushing before the entry insert makes the
                                                        // previous entry's buffered statements run before
                                                        // the id changes, so statements of two entries are
                                                        // never mixed in one block.
                                                        adoCmd.CommandText = (DsnFiType == 1 ? "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n" : "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n") +
                                                                            "BEGIN\r\n" + sbCurrentEntry.ToString() + "\r\nEND;";
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        sbCurrentEntry.Clear();
                                                    }

                                                    //CHARGES
                                                    if (sbCurrentEntryCharges.Length > 0)
                                                    {
                                                        adoCmd.CommandText = "BEGIN\r\n" + sbCurrentEntryCharges.ToString() + "\r\nEND;";
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        sbCurrentEntryCharges.Clear();
                                                    }

                                                    //INTEREST
                                                    if (sbCurrentEntryInterest.Length > 0)
                                                    {
                                                        adoCmd.CommandText = "BEGIN\r\n" + sbCurrentEntryInterest.ToString() + "\r\nEND;";
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        sbCurrentEntryInterest.Clear();
                                                    }

                                                    // With DsnFiType 1 the new entry id comes back as
                                                    // the IDENTRY column of the result; otherwise it
                                                    // comes back through an output parameter of that
                                                    // name, which is then deleted with the rest.
                                                    if (DsnFiType == 1)
                                                    {
                                                        adoCmd.CommandText = strSqlLine.Replace("$$IDRPT$$", iRptId.ToString());
                                                        adoRst = adoCmd.Execute(out l_oMissing, Missing.Value, -1);
                                                        iIDEntryTemp = (int)adoRst["IDENTRY"];
                                                    }
                                                    else
                                                    {
                                                        adoCmd.CommandText = strSqlLine.Replace("$$IDRPT$$", iRptId.ToString());
                                                        adoCmd.Parameters.Append(adoCmd.CreateParameter("IDENTRY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamOutput, 0, Missing.Value));
                                                        adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        iIDEntryTemp = (int)adoCmd.Parameters["IDENTRY"].Value;
                                                    }

                                                    for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);
                                                }
                                                else
                                                {
                                                    // Routing is by table name inside the line: lines
                                                    // mentioning DTSACCTRPT_E_CHRGS go to the charges
                                                    // block, DTSACCTRPT_E_INTEREST to the interest
                                                    // block, and all others to the entry block. With
                                                    // entry id 57, a buffered line has 57 in place of
                                                    // $$IDENTRY$$ and gets a trailing semicolon.
                                                    if (strSqlLine.Contains("DTSACCTRPT_E_CHRGS"))
                                                    {
                                                        sbCurrentEntryCharges.Append(strSqlLine.Replace("$$IDENTRY$$", iIDEntryTemp.ToString()));
                                                        sbCurrentEntryCharges.Append(";");
                                                    }
                                                    else if (strSqlLine.Contains("DTSACCTRPT_E_INTEREST"))
                                                    {
                                                        sbCurrentEntryInterest.Append(strSqlLine.Replace("$$IDENTRY$$", iIDEntryTemp.ToString()));
                                                        sbCurrentEntryInterest.Append(";");
                                                    }
                                                    else
                                                    {
                                                        sbCurrentEntry.Append(strSqlLine.Replace("$$IDENTRY$$", iIDEntryTemp.ToString()));
                                                        sbCurrentEntry.Append(";");
                                                    }

                                                    // Only this branch needs a final flush: the balance
                                                    // and entry branches leave nothing buffered after
                                                    // they run, so a file ending on one of those lines
                                                    // needs no extra step.
                                                    if (oReaderSql.EndOfStream)
                                                    {
                                                        //ENTRY
                                                        if (sbCurrentEntry.Length > 0)
                                                        {
                                                            adoCmd.CommandText = (DsnFiType == 1 ? "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n" : "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n") +
                                                                                "BEGIN\r\n" + sbCurrentEntry.ToString() + "\r\nEND;";
                                                            adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            sbCurrentEntry.Clear();
                                                        }

                                                        //CHARGES
                                                        if (sbCurrentEntryCharges.Length > 0)
                                                        {
                                                            adoCmd.CommandText = "BEGIN\r\n" + sbCurrentEntryCharges.ToString() + "\r\nEND;";
                                                            adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            sbCurrentEntryCharges.Clear();
                                                        }

                                                        //INTEREST
                                                        if (sbCurrentEntryInterest.Length > 0)
                                                        {
                                                            adoCmd.CommandText = "BEGIN\r\n" + sbCurrentEntryInterest.ToString() + "\r\nEND;";
                                                            adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            sbCurrentEntryInterest.Clear();
                                                        }
                                                    }

                                                }
                                            }
                                        }

                                        // Chooses where the closing balance goes. An existing
                                        // account whose stored currency differs from the report
                                        // currency is updated in DTSPAYCPTE_CURRENCY. A new
                                        // account, whose stored currency is empty, or one with a
                                        // matching currency is updated in DTSPAYCPTE. Nothing is
                                        // written when no CLAV balance was read.
                                        if (!string.IsNullOrEmpty(strReportCurrencyChildDB) && string.Compare(strReportCurrencyChildDB, strReportCurrencyChild) != 0)
                                        {
                                            //diff currency
                                            if (oBalanceDate != new DateTime())
                                            {
                                                // Only a row whose DATE_SVALEUR is still NULL is
                                                // updated, so a value already recorded stays. The
                                                // amount is signed by the credit indicator: 1500.25
                                                // with indicator false is stored as -1500.25, with
                                                // precision 19 and scale 5 set on the first
                                                // parameter.
                                                adoCmd.CommandText = "UPDATE DTSPAYCPTE_CURRENCY SET SOLDE_VALEUR = ?, DATE_SVALEUR = ? WHERE COMPTE = ? AND DEVISE = ? AND DATE_SVALEUR IS NULL";
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("SOLDE_VALEUR", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oBalanceAmount * (oBalanceCreditIndicator == true ? 1 : -1)));
                                                adoCmd.Parameters[0].NumericScale = 5; adoCmd.Parameters[0].Precision = 19;
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("DATE_SVALEUR", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oBalanceDate));
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, strReportCurrencyChild));
                                                adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                                for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);
                                            }
                                        }
                                        else
                                        {
                                            //same as report currency *latest rec
                                            if (oBalanceDate != new DateTime())
                                            {
                                                // Parameters bind to the ? placeholders by position,
                                                // so the parameter name DATE_SOLDE_FINAL does not
                                                // have to match the DATE_SVALEUR column.
                                                adoCmd.CommandText = "UPDATE DTSPAYCPTE SET SOLDE_VALEUR = ?, DATE_SVALEUR = ? WHERE COMPTE = ? AND DATE_SVALEUR IS NULL";
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("SOLDE_VALEUR", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oBalanceAmount * (oBalanceCreditIndicator == true ? 1 : -1)));
                                                adoCmd.Parameters[0].NumericScale = 5; adoCmd.Parameters[0].Precision = 19;
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oBalanceDate));
                                                adoCmd.Parameters.Append(adoCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oReport.ReportLocalAccountId));
                                                adoCmd.Execute(out l_oMissing, Missing.Value, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                                for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);
                                            }
                                        }

                                        // All database work for this report becomes permanent
                                        // here; clearing iTranId keeps a later error from calling
                                        // RollbackTrans on a transaction that is already
                                        // committed.
                                        adoCnx.CommitTrans(); iTranId = 0;

                                        // A comma goes before every element after the first, with
                                        // created and rejected reports counted alike, since both
                                        // are written into the same array.
                                        if (iNbrRecordsWritten > 0 || iNbrRecordsNotWritten > 0) oStream.Write(",");
                                        iNbrRecordsWritten++;
                                        m_GenRpt(oStream, oReport);

                                        // Token after the report: EndArray ends parsing; otherwise
                                        // it is the next report's StartObject, and the writer and
                                        // report are renewed before that report's properties
                                        // arrive. The new writer truncates the SQL file.
                                        reader.Read();
                                        if (string.Compare(reader.Path, "Report") == 0 && reader.TokenType.ToString() == "EndArray")
                                        {
                                            break;
                                        }

                                        //start anew
                                        oStreamSql = new StreamWriter(p_strReportFileSql, false);
                                        oReport = null; dSumAmount = 0;
                                        oReport = new Report();

                                    }
                                }

                            }
                            catch (Exception Ex)
                            {
                                // The failing token's path is kept for the rejection message
                                // before the reader moves on.
                                string p = reader.Path != null ? reader.Path : "";
                                // Climbs back out of nested containers: Skip passes over a
                                // container when the reader is on its start token, and Read moves
                                // on, repeated until Depth is 3 or less.
                                while (reader.Depth > 3)
                                {
                                    reader.Skip();
                                    reader.Read();
                                }

                                // If the report's EndObject was not reached, the remaining tokens
                                // up to the next EndObject are read and report-level values are
                                // assigned, so the rejection entry carries whatever report fields
                                // follow the point of failure.
                                if (!blnReportEndParsing)
                                {
                                    string propertyName = "";
                                    while (reader.Read())
                                    {
                                        if (!string.IsNullOrEmpty(propertyName))
                                        {
                                            PropertyInfo prop = oReport.GetType().GetProperty(propertyName);
                                            if (prop != null)
                                            {
                                                if (Debug) Console.WriteLine("\t\tReport -> PropertyName :[" + propertyName + "] Value :[" + reader.Value + "]");
                                                prop.SetValue(oReport, Convert.ChangeType(reader.Value, prop.PropertyType), null);
                                                propertyName = "";
                                            }
                                            else
                                            {
                                                if (Debug) Console.WriteLine("\t\t" + propertyName + " does not exist for Report level.");
                                            }
                                        }

                                        if (reader.TokenType.ToString() == "PropertyName") propertyName = reader.Value.ToString();

                                        if (reader.TokenType.ToString() == "EndObject")
                                        {
                                            break;
                                        }
                                    }
                                }

                                if (iNbrRecordsWritten > 0 || iNbrRecordsNotWritten > 0) oStream.Write(",");
                                iNbrRecordsNotWritten++;
                                // The rejection reason joins path and message, for example
                                // [Report[2]] [BIC Account inccorect] when the BIC check failed at
                                // report end.
                                m_GenRpt(oStream, oReport, "[" + p + "] [" + Ex.Message + "]");

                                // All parse buffers and dictionaries are emptied so nothing from
                                // the failed report carries into the next one.
                                oReport = null; oReport = new Report();
                                lstEntryDetails.Clear(); lstEntryCharges.Clear(); lstEntryInerest.Clear();
                                lstEntryDetailsCharges.Clear(); lstEntryDetailsInterest.Clear();
                                dicEntryDetailsCharges.Clear(); dicEntryDetailsInterest.Clear();

                                // Rolls back only if a transaction was begun for this report;
                                // failures while parsing happen before BeginTrans, so iTranId is
                                // still 0 then.
                                if (iTranId != 0) { adoCnx.RollbackTrans(); iTranId = 0; }

                                for (int i = adoCmd.Parameters.Count - 1; i >= 0; i--) adoCmd.Parameters.Delete(i);

                                // Closing and nulling the writer makes the next report's start
                                // create a fresh, truncated SQL file.
                                if (oStreamSql != null)
                                {
                                    oStreamSql.Close(); oStreamSql.Dispose(); oStreamSql = null;
                                }
                            }

                        }
                        else
                        {
                            // Tokens outside a recognised report start are treated as root-level
                            // data and assigned to Root by the same name-then-value pattern.
                            if (!string.IsNullOrEmpty(propertyRootName))
                            {
                                PropertyInfo prop = r.GetType().GetProperty(propertyRootName);
                                if (prop != null)
                                {
                                    if (Debug) Console.WriteLine("\t\root -> PropertyName :[" + propertyRootName + "] Value :[" + reader.Value + "]");
                                    prop.SetValue(r, Convert.ChangeType(reader.Value, prop.PropertyType), null);
                                    propertyRootName = "";
                                }
                                else
                                {
                                    if (Debug) Console.WriteLine("\t\t" + propertyRootName + " does not exist for root level.");
                                }
                            }

                            if (reader.TokenType.ToString() == "PropertyName") propertyRootName = reader.Value.ToString();
                        }
                    }

                }

                // Closes report_list before the counters are written.
                oStream.Write("]");

                // With no report read at all, a root ErrorCode becomes an exception carrying
                // ErrorMessage and ErrorString, with blank parts as empty text; the outer catch
                // rethrows it.
                if (iNbrRecordsWritten == 0 && iNbrRecordsNotWritten == 0)
                {
                    if (!string.IsNullOrWhiteSpace(r.ErrorCode))
                    {
                        throw new Exception("ErrorMessage [" + (string.IsNullOrWhiteSpace(r.ErrorMessage) ? "" : r.ErrorMessage) + "] ErrorString [" + (string.IsNullOrWhiteSpace(r.ErrorString) ? "" : r.ErrorString) + "]");
                    }
                }

                // StreamWriter.Write formats the three values into the placeholders, each written
                // as a quoted string; mode is the raw STMTMODE value.
                oStream.Write(@",""nbrstmtcreated"": ""{0}"", ""nbrstmtrejected"": ""{1}"", ""mode"": ""{2}""", iNbrRecordsWritten, iNbrRecordsNotWritten, p_hashParams["STMTMODE"]);

                oStream.Write(@"}");
                // The connection is closed here on success; on failure the outer catch closes it.
                adoCnx.Close();

            }
            catch (Exception e)
            {
                // Errors outside the per-report handler end the whole run: an open transaction is
                // rolled back, the connection is closed, and a new exception with the same message
                // is thrown, so the original stack trace is not carried along.
                if (Debug) Console.WriteLine("RecordJob error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                if (adoCnx != null)
                {
                    if (adoCnx.State == (int)ObjectStateEnum.adStateOpen)
                    {
                        if (iTranId != 0) adoCnx.RollbackTrans();
                        adoCnx.Close();
                    }
                }
                throw new Exception(e.Message);
            }
            finally
            {
                // Runs on success and on failure. Both writers are closed, and the temporary SQL
                // file is removed unless Debug is set, in which case the last report's SQL stays
                // on disk.
                if (oStream != null)
                {
                    oStream.Close();
                    oStream.Dispose();
                }
                if (oStreamSql != null)
                {
                    oStreamSql.Close();
                    oStreamSql.Dispose();
                }
                if (!Debug)
                {
                    if (File.Exists(p_strReportFileSql)) File.Delete(p_strReportFileSql);
                }
            }
        }
    }
}

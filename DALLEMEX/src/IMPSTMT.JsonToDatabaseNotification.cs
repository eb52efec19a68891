/*
 * Reads notification JSON for a job as a token stream and loads each notification, with its
 * entries, entry details, charges and interest, into the database over ADODB. Values are set on
 * entity objects by reflection as tokens arrive. Each entry's child rows are written as SQL lines
 * to a per-job temp file. When a notification ends, that file is replayed inside one transaction,
 * after the header row and the account referential have been settled. A notification that fails is
 * rolled back, reported with its error and skipped while the others go on, and the results and
 * totals are written as JSON to the report file.
 */
using System.Collections;
using System;
using System.Collections.Generic;
using System.Web;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using System.Globalization;
using Newtonsoft.Json;
using ADODB;
using System.Reflection;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        #region Methods_IntegrationProject

        /// <summary>
        /// Permet d'intégrer le relevé de type camt54.N au format Json dans les tables dédiées.
        /// </summary>
        /// <param name="p_hashParams">Hashtable contenant les paramètres d'intégration.</param>
        /// <param name="p_strReportFile">Chemin du fichier de sorti(erreur).</param>
        private void m_RunJsonToDatabaseNtf(Hashtable p_hashParams, string p_strReportFile)
        {
            // One connection and one command object serve every statement of the run. The command
            // is retargeted by changing CommandText, so its Parameters collection must be emptied
            // after each parameterised call, or leftover parameters would bind to the next
            // statement.
            ADODB.Connection l_cnxnDatabase = new ADODB.Connection();
            ADODB.Command l_cmdDatabase = new ADODB.Command();
            // Holds whichever recordset the last query returned: header id, entry id, account
            // lookup or currency count. Each use closes it and sets it back to null before the
            // next query.
            ADODB.Recordset l_rcdDatabase = null;

            // Receives the JSON report: one object holding a notification_list array filled by
            // m_GenRpt, followed by the created count, the rejected count and the mode.
            StreamWriter l_streamReport = null;

            // Writer for the temporary SQL file of the notification being parsed. It is null
            // between a failure and the next notification start. It is closed before integration
            // so the file can be read back.
            StreamWriter l_streamNtf = null;

            // Accumulates the notification-level values set by reflection. It is replaced by a
            // fresh instance after each notification, whether that notification was integrated or
            // rejected.
            Notification l_ntfNotificationEntity = new Notification();
            // Código: Inicialización de objetos de Notification para contener el dato al harm de leer el archivo Json
            Root l_root = new Root();
            // Details of the entry being parsed. The list is cleared when a new Entry array starts
            // and again after the entry's SQL has been written.
            List<EntryDetailsNtf> l_listEntryDetailsNtf = new List<EntryDetailsNtf>();
            // Detail-level charges and interest, stored per detail and keyed by that detail's
            // GetHashCode so they can be written right after it. Dictionary.Add throws on a
            // repeated key, which makes the current notification fail and be reported.
            Dictionary<int, List<EntryDetailsChargesNtf>> l_dicEntryDetailsChargesNtf = new Dictionary<int, List<EntryDetailsChargesNtf>>();
            Dictionary<int, List<EntryDetailsInterestNtf>> l_dicEntryDetailsInterestNtf = new Dictionary<int, List<EntryDetailsInterestNtf>>();
            // Entry-level charges and interest, plus the working lists for the charges and
            // interest of the detail in progress. All of them are emptied after their SQL is
            // written and again when a notification fails.
            List<EntryChargesNtf> l_listEntryChargesNtf = new List<EntryChargesNtf>();
            List<EntryInterestNtf> l_listEntryInterestNtf = new List<EntryInterestNtf>();
            List<EntryDetailsChargesNtf> l_listEntryDetailsChargesNtf = new List<EntryDetailsChargesNtf>();
            List<EntryDetailsInterestNtf> l_listEntryDetailsInterestNtf = new List<EntryDetailsInterestNtf>();

            // Type.Missing fills the optional by-reference arguments of ADODB Command.Execute.
            // l_objParameters is reset to it before every call because the argument is passed by
            // ref.
            object l_objRecordsAffected = Type.Missing;
            object l_objParameters = Type.Missing;

            // Nesting level returned by BeginTrans. A nonzero value means a transaction is open,
            // which both catch blocks use to decide whether to call RollbackTrans. It is set back
            // to 0 after a commit or a rollback.
            int l_iPreviousTrans = 0;
            // Counts of integrated and rejected notifications. When their sum is above zero, the
            // report writers put a comma before the next list item, so the first item gets none.
            int l_iNtfCreated = 0;
            int l_iNtfFaulty = 0;
            // Index of the next notification object to look for in the reader path; for example, 0
            // matches Notification[0]. It is reset for each input file and advanced each time a
            // notification object starts.
            int l_iNtfIndex = 0;
            // Set once a notification's EndObject has been reached. The failure handler reads it
            // to decide whether the rest of that notification still has to be read to fill its
            // header values.
            bool l_bCheckBeginTag = false;
            // Quoted, comma-separated list of the distinct BTC internal codes of the current
            // notification's entries; for example, codes A, B, A give 'A','B'. It is passed to
            // m_ReplaceNtf and m_ErrorNtf and must not be empty at integration.
            string l_strCheckPath = "";
            // Temp SQL file path built from the job id; for example, IDJOB 42 gives the temp
            // folder followed by 42_request.out. The same path is reused for every notification
            // and is deleted in finally unless Debug is set.
            string l_strNtfPathNtfTemp = System.IO.Path.GetTempPath() + p_hashParams["IDJOB"].ToString() + "_request.out";
            // Código: Fin de la inicialización de objetos de Notification para contener el dato al harm de leer el archivo Json
            try
            {
                // Code: Check Migration mode.
                if ((int)p_hashParams["STMTMODE"] != 0 && (int)p_hashParams["STMTMODE"] != 1 && (int)p_hashParams["STMTMODE"] != 2) throw new Exception(String.Format("Import mode unknown [{0}]", p_hashParams["STMTMODE"]));

                // Code: Initialize StreamWriters.
                l_streamReport = new StreamWriter(p_strReportFile);

                // Code: Initialize and Open connection to database for Migration.
                l_cnxnDatabase.CursorLocation = ADODB.CursorLocationEnum.adUseClient;

                // Code: Set transaction level in case of UnCommitted Tables.
                if (DsnFiType == 1) l_cnxnDatabase.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted;

                // The client cursor and, when DsnFiType is 1, read-uncommitted isolation are
                // configured before opening. The isolation level then applies to each BeginTrans
                // below.
                l_cnxnDatabase.Open(DsnFi);
                l_cmdDatabase.ActiveConnection = l_cnxnDatabase;

                // Opens the report object and its notification_list array. Each notification
                // result is appended as an element, and the array is closed only after all input
                // files have been read.
                l_streamReport.Write("{\"notification_list\": [");
                JsonSerializer l_jsonSerialize = new JsonSerializer();
                List<string> l_listNtfPath = new List<string>();
                // For the CAMT054 format the input is split into numbered files STMTOUTFILE.0,
                // STMTOUTFILE.1 and so on, collected up to the first missing number. With .0, .1
                // and .3 present, only .0 and .1 are read. Any other format reads STMTOUTFILE
                // itself.
                if (string.Compare(p_hashParams["STMTFORMAT"].ToString(), "CAMT054") == 0)
                {
                    bool l_bSignal = true;
                    int l_iSignal = 0;
                    while (l_bSignal)
                    {
                        if (File.Exists(p_hashParams["STMTOUTFILE"].ToString() + "." + l_iSignal.ToString())) l_listNtfPath.Add(p_hashParams["STMTOUTFILE"].ToString() + "." + l_iSignal.ToString());
                        else l_bSignal = false;
                        l_iSignal++;
                    }
                }
                else
                {
                    l_listNtfPath.Add(p_hashParams["STMTOUTFILE"].ToString());
                }
                // Each file gets its own reader. The notification entity, collections, counters,
                // code list and temp writer all carry over from one file to the next.
                foreach(string _ntfPath in l_listNtfPath)
                {
                    // Reader paths restart at Notification[0] in every file, so the expected index
                    // is reset before that file is read.
                    l_iNtfIndex = 0;
                    // A file that has disappeared since the existence check makes File.Open throw
                    // outside the per-notification handler, which ends the whole run through the
                    // outer catch.
                    using (FileStream l_streamReadNtf = File.Open(@_ntfPath, FileMode.Open))
                    {
                        using (var l_steamReaderNtf = new StreamReader(l_streamReadNtf))
                        {
                            using (var l_jsonReader = new JsonTextReader(l_steamReaderNtf))
                            {
                                string l_strProp = "";
                                // Top-level loop. Tokens outside a notification are collected into
                                // l_root, while the start of the expected notification object
                                // hands control to the notification loop. That loop keeps reading
                                // until the Notification array ends or a notification fails.
                                while (l_jsonReader.Read())
                                {
                                    #region Code: Main json part

                                    // Matches only the StartObject of the notification with the
                                    // expected index, such as path Notification[0] for the first
                                    // one. After a failure, control returns here and this test
                                    // picks up the next notification object when it starts.
                                    if (string.Compare(l_jsonReader.Path, "Notification[" + l_iNtfIndex.ToString() + "]") == 0 && l_jsonReader.TokenType.ToString() == "StartObject")
                                    {
                                        // All work for one notification runs inside this try. A
                                        // parsing, conversion or database error therefore rejects
                                        // only the current notification, and reading resumes with
                                        // the next one.
                                        try
                                        {
                                            // The index is advanced first, so the inner loop
                                            // recognises the following notification, for example
                                            // Notification[1], when it starts.
                                            l_iNtfIndex++;
                                            l_bCheckBeginTag = false;
                                            l_strCheckPath = "";
                                            // Code: Initialize StreamWriters.
                                            if (l_streamNtf == null) l_streamNtf = new StreamWriter(l_strNtfPathNtfTemp, false);


                                            string l_strPropName = "";

                                            // Notification loop. It reads property values of the
                                            // notification and dives into its Entry arrays. On the
                                            // notification's EndObject it integrates that
                                            // notification, then carries straight on into the
                                            // following notifications of the same array.
                                            while (l_jsonReader.Read())
                                            {
                                                // A following notification starts within this loop,
                                                // so the expected index is advanced and its BTC code
                                                // list restarted here rather than in the outer test.
                                                if (string.Compare(l_jsonReader.Path, "Notification[" + l_iNtfIndex.ToString() + "]") == 0 && l_jsonReader.TokenType.ToString() == "StartObject")
                                                {
                                                    l_iNtfIndex++;
                                                    l_strCheckPath = "";
                                                }
                                                #region Code: Inner json part
                                                // The end of the Notification array ends the inner
                                                // loop. The outer loop then sees the same token at
                                                // its own end check and stops reading the file.
                                                if (string.Compare(l_jsonReader.Path, "Notification") == 0 && l_jsonReader.TokenType.ToString() == "EndArray")
                                                {
                                                    break;
                                                }
                                                // Pending-name pattern: a PropertyName token stores
                                                // the name, and the next token's value is assigned
                                                // to the notification property of that name by
                                                // reflection. Entry, Charges and Interest are
                                                // excluded because their values are arrays handled
                                                // by the branches below.
                                                if (!string.IsNullOrEmpty(l_strPropName) && l_strPropName != "Entry" && l_strPropName != "Charges" && l_strPropName != "Interest")
                                                {
                                                    PropertyInfo l_propReflect = l_ntfNotificationEntity.GetType().GetProperty(l_strPropName);
                                                    if (l_propReflect != null)
                                                    {
                                                        if (Debug) Console.WriteLine("\t\t" + "Notification" + " -> " + "PropertyName :[" + l_strPropName + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                        // Convert.ChangeType with the invariant culture
                                                        // turns the JSON value into the property's type. For
                                                        // example, the text 12.50 becomes the decimal 12.50
                                                        // whatever the machine culture. A null value for a
                                                        // value-type property throws InvalidCastException
                                                        // and rejects the notification.
                                                        l_propReflect.SetValue(l_ntfNotificationEntity, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                        l_strPropName = "";
                                                    }
                                                    else
                                                    {
                                                        // An unknown name stays pending until the next
                                                        // PropertyName replaces it, so fields the entity
                                                        // lacks are ignored. With Debug on, each miss is
                                                        // logged.
                                                        if (Debug) Console.WriteLine("\t\t" + l_strPropName + " does not exist for " + "Notification" + " level.");
                                                    }
                                                }
                                                // The name is recorded after the value step. On a
                                                // PropertyName token the previous pending name is
                                                // tested first, and the new name only takes effect
                                                // from the next token.
                                                if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropName = l_jsonReader.Value.ToString();

                                                // An Entry property opens the entry array. A new
                                                // entry object is prepared and the details list is
                                                // emptied before the array is read.
                                                if (l_jsonReader.TokenType.ToString() == "PropertyName" && l_jsonReader.Value.ToString() == "Entry")
                                                {

                                                    EntryNtf l_entryNtf = new EntryNtf();
                                                    string l_strPropNameEntry = "";
                                                    l_listEntryDetailsNtf.Clear();

                                                    // Entry loop. It fills the current entry by the same
                                                    // pending-name pattern and handles its Interest,
                                                    // Charges and EntryDetails arrays. Each entry's
                                                    // EndObject writes that entry's SQL, and the loop
                                                    // stops at the end of the Entry array.
                                                    while (l_jsonReader.Read())
                                                    {
                                                        // EntryDetails is excluded because its value is an
                                                        // array handled by the EntryDetails branch below.
                                                        if (!string.IsNullOrEmpty(l_strPropNameEntry) && l_strPropNameEntry != "EntryDetails")
                                                        {
                                                            PropertyInfo l_propReflect = l_entryNtf.GetType().GetProperty(l_strPropNameEntry);
                                                            if (l_propReflect != null)
                                                            {
                                                                if (Debug) Console.WriteLine("\t\t" + "Entry" + " -> " + "PropertyName :[" + l_strPropNameEntry + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                                l_propReflect.SetValue(l_entryNtf, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                                l_strPropNameEntry = "";
                                                            }
                                                            else
                                                            {
                                                                if (Debug) Console.WriteLine("\t\t" + l_strPropNameEntry + " does not exist for " + "Entry" + " level.");
                                                            }
                                                        }
                                                        if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropNameEntry = l_jsonReader.Value.ToString();

                                                        #region Code: In Entry Part
                                                        // Entry-level Interest array. Each object's
                                                        // EndObject adds it to l_listEntryInterestNtf, and a
                                                        // new object is started for the next element.
                                                        if (l_jsonReader.TokenType.ToString() == "PropertyName" && l_jsonReader.Value.ToString() == "Interest")
                                                        {
                                                            EntryInterestNtf l_entryInterestNtf = new EntryInterestNtf();
                                                            string l_strPropNameEntryInterest = "";

                                                            while (l_jsonReader.Read())
                                                            {
                                                                if (!string.IsNullOrEmpty(l_strPropNameEntry))
                                                                {
                                                                    PropertyInfo l_propReflect = l_entryInterestNtf.GetType().GetProperty(l_strPropNameEntryInterest);
                                                                    if (l_propReflect != null)
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + "Interest" + " -> " + "PropertyName :[" + l_strPropNameEntryInterest + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                                        l_propReflect.SetValue(l_entryInterestNtf, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                                        l_strPropNameEntryInterest = "";
                                                                    }
                                                                    else
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + l_strPropNameEntryInterest + " does not exist for " + "Interest" + " level.");
                                                                    }
                                                                }

                                                                if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropNameEntryInterest = l_jsonReader.Value.ToString();


                                                                if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                                {
                                                                    if (Debug) Console.WriteLine("EndObject " + "Interest");
                                                                    l_listEntryInterestNtf.Add(l_entryInterestNtf);
                                                                    l_entryInterestNtf = null;
                                                                    l_entryInterestNtf = new EntryInterestNtf();
                                                                    // One more token is read past an element's
                                                                    // EndObject. The next element's StartObject keeps
                                                                    // the loop going, while EndArray ends it; for
                                                                    // example, [{...},{...}] stops right after the
                                                                    // second element.
                                                                    l_jsonReader.Read();
                                                                    if (l_jsonReader.TokenType.ToString() == "EndArray")
                                                                    {
                                                                        break;
                                                                    }
                                                                }
                                                            }

                                                        }
                                                        // Entry-level Charges array, read the same way as
                                                        // Interest into l_listEntryChargesNtf, with one
                                                        // token read past each EndObject to detect the end
                                                        // of the array.
                                                        if (l_jsonReader.TokenType.ToString() == "PropertyName" && l_jsonReader.Value.ToString() == "Charges")
                                                        {
                                                            EntryChargesNtf l_entryChargesNtf = new EntryChargesNtf();
                                                            string l_strPropNameEntryCharges = "";

                                                            while (l_jsonReader.Read())
                                                            {
                                                                if (!string.IsNullOrEmpty(l_strPropNameEntry))
                                                                {
                                                                    PropertyInfo l_propReflect = l_entryChargesNtf.GetType().GetProperty(l_strPropNameEntryCharges);
                                                                    if (l_propReflect != null)
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + "Charges" + " -> " + "PropertyName :[" + l_strPropNameEntryCharges + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                                        l_propReflect.SetValue(l_entryChargesNtf, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                                        l_strPropNameEntryCharges = "";
                                                                    }
                                                                    else
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + l_strPropNameEntryCharges + " does not exist for " + "Charges" + " level.");
                                                                    }
                                                                }

                                                                if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropNameEntryCharges = l_jsonReader.Value.ToString();


                                                                if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                                {
                                                                    if (Debug) Console.WriteLine("EndObject " + "Charges");
                                                                    l_listEntryChargesNtf.Add(l_entryChargesNtf);
                                                                    l_entryChargesNtf = null;
                                                                    l_entryChargesNtf = new EntryChargesNtf();
                                                                    l_jsonReader.Read();
                                                                    if (l_jsonReader.TokenType.ToString() == "EndArray")
                                                                    {
                                                                        break;
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        #endregion

                                                        // EntryDetails array. Each detail is filled by
                                                        // reflection and may carry its own Interest and
                                                        // Charges arrays, which are gathered in the
                                                        // detail-level working lists until the detail ends.
                                                        if (l_jsonReader.TokenType.ToString() == "PropertyName" && l_jsonReader.Value.ToString() == "EntryDetails")
                                                        {
                                                            EntryDetailsNtf l_entryDetailsNtf = new EntryDetailsNtf();
                                                            string l_strPropNameEntryDetails = "";

                                                            while (l_jsonReader.Read())
                                                            {
                                                                
                                                                if (!string.IsNullOrEmpty(l_strPropNameEntry))
                                                                {
                                                                    PropertyInfo l_propReflect = l_entryDetailsNtf.GetType().GetProperty(l_strPropNameEntryDetails);
                                                                    if (l_propReflect != null)
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + "EntryDetails"  + " -> " + "PropertyName :[" + l_strPropNameEntryDetails + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                                        l_propReflect.SetValue(l_entryDetailsNtf, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                                        l_strPropNameEntryDetails = "";
                                                                    }
                                                                    else
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + l_strPropNameEntryDetails + " does not exist for " + "EntryDetails" + " level.");
                                                                    }
                                                                }

                                                                if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropNameEntryDetails = l_jsonReader.Value.ToString();


                                                                // Detail-level Interest objects go to
                                                                // l_listEntryDetailsInterestNtf. That list belongs
                                                                // to the detail in progress until the detail's
                                                                // EndObject hands it over to the dictionary.
                                                                if (l_jsonReader.TokenType.ToString() == "PropertyName" && l_jsonReader.Value.ToString() == "Interest")
                                                                {
                                                                    EntryDetailsInterestNtf l_entryDetailsInterestNtf = new EntryDetailsInterestNtf();
                                                                    string l_strPropNameEntryDetailsInterest = "";

                                                                    while (l_jsonReader.Read())
                                                                    {
                                                                        if (!string.IsNullOrEmpty(l_strPropNameEntry))
                                                                        {
                                                                            PropertyInfo l_propReflect = l_entryDetailsInterestNtf.GetType().GetProperty(l_strPropNameEntryDetailsInterest);
                                                                            if (l_propReflect != null)
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\t" + "EntryDetails" + "\\" + "Interest" +  " -> " + "PropertyName :[" + l_strPropNameEntryDetailsInterest + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                                                l_propReflect.SetValue(l_entryDetailsInterestNtf, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                                                l_strPropNameEntryDetailsInterest = "";
                                                                            }
                                                                            else
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\t" + l_strPropNameEntryDetailsInterest + " does not exist for " + "EntryDetails" + "\\" + "Interest" + " level.");
                                                                            }
                                                                        }

                                                                        if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropNameEntryDetailsInterest = l_jsonReader.Value.ToString();

                                                                        if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                                        {
                                                                            if (Debug) Console.WriteLine("EndObject " + "EntryDetails" + "\\" + "Interest");
                                                                            l_listEntryDetailsInterestNtf.Add(l_entryDetailsInterestNtf);
                                                                            l_entryDetailsInterestNtf = null;
                                                                            l_entryDetailsInterestNtf = new EntryDetailsInterestNtf();
                                                                            l_jsonReader.Read();
                                                                            if (l_jsonReader.TokenType.ToString() == "EndArray")
                                                                            {
                                                                                break;
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                                // Detail-level Charges objects, gathered for the
                                                                // detail in progress the same way as its interest,
                                                                // into l_listEntryDetailsChargesNtf.
                                                                if (l_jsonReader.TokenType.ToString() == "PropertyName" && l_jsonReader.Value.ToString() == "Charges")
                                                                {
                                                                    EntryDetailsChargesNtf l_entryDetailsChargesNtf = new EntryDetailsChargesNtf();
                                                                    string l_strPropNameEntryDetailsCharges = "";

                                                                    while (l_jsonReader.Read())
                                                                    {
                                                                        if (!string.IsNullOrEmpty(l_strPropNameEntry))
                                                                        {
                                                                            PropertyInfo l_propReflect = l_entryDetailsChargesNtf.GetType().GetProperty(l_strPropNameEntryDetailsCharges);
                                                                            if (l_propReflect != null)
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\t" + "Charges" + " -> " + "PropertyName :[" + l_strPropNameEntryDetailsCharges + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                                                l_propReflect.SetValue(l_entryDetailsChargesNtf, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                                                l_strPropNameEntryDetailsCharges = "";
                                                                            }
                                                                            else
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\t" + l_strPropNameEntryDetailsCharges + " does not exist for " + "Charges" + " level.");
                                                                            }
                                                                        }

                                                                        if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropNameEntryDetailsCharges = l_jsonReader.Value.ToString();

                                                                        if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                                        {
                                                                            if (Debug) Console.WriteLine("EndObject " + "Charges");
                                                                            l_listEntryDetailsChargesNtf.Add(l_entryDetailsChargesNtf);
                                                                            l_entryDetailsChargesNtf = null;
                                                                            l_entryDetailsChargesNtf = new EntryDetailsChargesNtf();
                                                                            l_jsonReader.Read();
                                                                            if (l_jsonReader.TokenType.ToString() == "EndArray")
                                                                            {
                                                                                break;
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                                // The detail ends. It is added to the details list,
                                                                // and copies of its charges and interest lists are
                                                                // stored under its hash code. Copies are needed
                                                                // because the working lists are cleared right after
                                                                // for the next detail.
                                                                if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                                {
                                                                    if (Debug) Console.WriteLine("EndObject " + "EntryDetails");
                                                                    l_listEntryDetailsNtf.Add(l_entryDetailsNtf);
                                                                    l_dicEntryDetailsChargesNtf.Add(l_entryDetailsNtf.GetHashCode(), new List<EntryDetailsChargesNtf>(l_listEntryDetailsChargesNtf));
                                                                    l_listEntryDetailsChargesNtf.Clear();
                                                                    l_dicEntryDetailsInterestNtf.Add(l_entryDetailsNtf.GetHashCode(), new List<EntryDetailsInterestNtf>(l_listEntryDetailsInterestNtf));
                                                                    l_listEntryDetailsInterestNtf.Clear();
                                                                    l_entryDetailsNtf = null;
                                                                    l_entryDetailsNtf = new EntryDetailsNtf();
                                                                    l_jsonReader.Read();
                                                                    if (l_jsonReader.TokenType.ToString() == "EndArray")
                                                                    {
                                                                        break;
                                                                    }
                                                                }
                                                            }

                                                        }

                                                        #region Code: Management(extraction)
                                                        // End of an entry. Its SQL and that of its children
                                                        // is written to the temp file in a fixed order: the
                                                        // entry first, then each detail followed by its own
                                                        // charges and interest, then the entry's charges and
                                                        // interest. The replay relies on the entry line
                                                        // coming first to get the entry id.
                                                        if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                        {
                                                            // NtfNbrEntry counts entries as each one ends; an
                                                            // Entry array of three objects adds 3. The count
                                                            // starts afresh with each new notification entity.
                                                            l_ntfNotificationEntity.NtfNbrEntry += 1;

                                                            if (Debug) Console.WriteLine("EndObject " + "Entry");
                                                            // Entries without a BTC internal code add nothing to
                                                            // the code list. The quoted Contains test adds each
                                                            // code only once.
                                                            if (!string.IsNullOrEmpty(l_entryNtf.BTCInternalCode))
                                                            {
                                                                if (!l_strCheckPath.Contains("'" + l_entryNtf.BTCInternalCode + "'"))
                                                                {
                                                                    if (string.IsNullOrEmpty(l_strCheckPath)) l_strCheckPath = "'" + l_entryNtf.BTCInternalCode + "'";
                                                                    else l_strCheckPath = l_strCheckPath + ",'" + l_entryNtf.BTCInternalCode + "'";
                                                                }
                                                            }

                                                            // The replay below treats a line starting with
                                                            // INSERT INTO DTSACCTNTF_ENTRY as an entry insert
                                                            // and every other line as a child of the last entry,
                                                            // so this writing order must be kept.
                                                            l_streamNtf.Write(m_GetSqlForEntry(l_entryNtf));
                                                            foreach (EntryDetailsNtf entryDetailsNtf in l_listEntryDetailsNtf)
                                                            {
                                                                l_streamNtf.Write(m_GetSqlForEntryDetails(entryDetailsNtf));
                                                                // The Count test guards the indexer. Every detail in
                                                                // the list had entries added to both dictionaries
                                                                // together, and each pair is removed once written,
                                                                // leaving both dictionaries empty when the entry is
                                                                // done.
                                                                if (l_dicEntryDetailsChargesNtf.Count > 0)
                                                                {
                                                                    foreach (EntryDetailsChargesNtf entryDetailsChargesNtf in l_dicEntryDetailsChargesNtf[entryDetailsNtf.GetHashCode()])
                                                                    {
                                                                        l_streamNtf.Write(m_GetSqlForEntryDetailsCharges(entryDetailsChargesNtf));
                                                                    }
                                                                    l_dicEntryDetailsChargesNtf[entryDetailsNtf.GetHashCode()].Clear();
                                                                    l_dicEntryDetailsChargesNtf.Remove(entryDetailsNtf.GetHashCode());
                                                                }
                                                                if (l_dicEntryDetailsInterestNtf.Count > 0)
                                                                {
                                                                    foreach (EntryDetailsInterestNtf entryDetailsInterestNtf in l_dicEntryDetailsInterestNtf[entryDetailsNtf.GetHashCode()])
                                                                    {
                                                                        l_streamNtf.Write(m_GetSqlForEntryDetailsInterest(entryDetailsInterestNtf));
                                                                    }
                                                                    l_dicEntryDetailsInterestNtf[entryDetailsNtf.GetHashCode()].Clear();
                                                                    l_dicEntryDetailsInterestNtf.Remove(entryDetailsNtf.GetHashCode());
                                                                }
                                                            }
                                                            // Details and the entry-level charges and interest
                                                            // are cleared so the next entry of the array starts
                                                            // empty.
                                                            l_listEntryDetailsNtf.Clear();
                                                            foreach (EntryChargesNtf entryChargesNtf in l_listEntryChargesNtf)
                                                            {
                                                                l_streamNtf.Write(m_GetSqlForEntryCharges(entryChargesNtf));
                                                            }
                                                            l_listEntryChargesNtf.Clear();
                                                            foreach (EntryInterestNtf entryInterestNtf in l_listEntryInterestNtf)
                                                            {
                                                                l_streamNtf.Write(m_GetSqlForEntryInterest(entryInterestNtf));
                                                            }
                                                            l_listEntryInterestNtf.Clear();
                                                            l_entryNtf = null;
                                                            l_entryNtf = new EntryNtf();
                                                            // As with the nested arrays, one token is read past
                                                            // the entry's EndObject to see whether the Entry
                                                            // array ends.
                                                            l_jsonReader.Read();
                                                            if (l_jsonReader.TokenType.ToString() == "EndArray")
                                                            {
                                                                break;
                                                            }
                                                        }
                                                        #endregion
                                                    }

                                                }
                                                #endregion

                                                // EndObject tokens of entries and their children are
                                                // consumed by the loops above, so one reaching this
                                                // point is taken as the end of the notification.
                                                // Integration of that notification into the database
                                                // starts here.
                                                if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                {
                                                    l_bCheckBeginTag = true;
                                                    // Header id of the notification. The mode routine
                                                    // may set it to an existing header through its ref
                                                    // argument; otherwise it stays 0 and a new header is
                                                    // inserted below.
                                                    int l_iNtfIdIndex = 0;
                                                    if (Debug) Console.WriteLine("EndObject Notif");
                                                    #region Code: Integration in database
                                                    // Closing the temp writer flushes all SQL lines of
                                                    // this notification, so the file can be opened for
                                                    // reading further down.
                                                    if (l_streamNtf != null)
                                                    {
                                                        l_streamNtf.Close();
                                                        l_streamNtf.Dispose();
                                                        l_streamNtf = null;
                                                    }

                                                    // Code: Begin Transaction
                                                    l_iPreviousTrans = l_cnxnDatabase.BeginTrans();
                                                    // A blank currency defaults to EUR before the mode
                                                    // routines, the referential check and the account
                                                    // tables use it.
                                                    if (string.IsNullOrWhiteSpace(l_ntfNotificationEntity.AccountCurrency)) l_ntfNotificationEntity.AccountCurrency = "EUR";

                                                    // A notification whose entries had no BTC internal
                                                    // code is rejected. The throw goes to the
                                                    // notification catch, which rolls back the
                                                    // transaction just begun.
                                                    if (string.IsNullOrEmpty(l_strCheckPath)) throw new Exception("BTC code list is empty.");
                                                    // STMTMODE chooses the header handling: 0 calls
                                                    // m_ReplaceNtf and 2 calls m_ErrorNtf, both with the
                                                    // code list, while 1 calls m_AddNtf. Each gets the
                                                    // shared command inside the open transaction and may
                                                    // set l_iNtfIdIndex.
                                                    if ((int)p_hashParams["STMTMODE"] == 0) m_ReplaceNtf(ref l_cmdDatabase, l_ntfNotificationEntity, l_strCheckPath, ref l_iNtfIdIndex);
                                                    else if ((int)p_hashParams["STMTMODE"] == 1)
                                                    {
                                                        m_AddNtf(ref l_cmdDatabase, l_ntfNotificationEntity, ref l_iNtfIdIndex);
                                                    }
                                                    else if ((int)p_hashParams["STMTMODE"] == 2) m_ErrorNtf(ref l_cmdDatabase, l_ntfNotificationEntity, l_strCheckPath, ref l_iNtfIdIndex);


                                                    // m_ManageReferential may replace the owner id and
                                                    // the BIC through its ref arguments. The results are
                                                    // written back to the entity so the header insert
                                                    // and the report use them.
                                                    string AggrementId = l_ntfNotificationEntity.NtfAccountOwner;
                                                    string BIC = l_ntfNotificationEntity.NtfBICAccount;

                                                    m_ManageReferential(ref AggrementId, ref BIC, l_ntfNotificationEntity.NtfLocalAccountId, l_ntfNotificationEntity.AccountCurrency, ref l_cmdDatabase);

                                                    // A BIC of 8 characters or fewer gets XXX appended,
                                                    // so ABCDEFGH becomes ABCDEFGHXXX. Any result that
                                                    // is not 11 characters long rejects the
                                                    // notification: a 6-character code becomes 9
                                                    // characters, and a 10-character one is kept
                                                    // unchanged, so both fail.
                                                    BIC = (BIC.Length > 8 ? BIC : (BIC + "XXX"));

                                                    l_ntfNotificationEntity.NtfAccountOwner = AggrementId;
                                                    l_ntfNotificationEntity.NtfBICAccount = BIC;
                                                    if ((l_ntfNotificationEntity.NtfBICAccount.Length != 11)) throw new Exception("BIC Account inccorect");

                                                    bool boolUnknownLocalAccount;
                                                    string strLocalAccountCurrency;
                                                    string strLocalAccountAggrementId;
                                                    string strLocalAccountBIC;
                                                    string strLocalAccountCurrencyConvert;

                                                    // With no existing header, the header insert from
                                                    // m_GetSqlForNtf returns the new IDNTF. It arrives
                                                    // as a recordset column when DsnFiType is 1, or
                                                    // through an IDNTF output parameter otherwise.
                                                    if (l_iNtfIdIndex == 0)
                                                    {
                                                        if(DsnFiType == 1)
                                                        {
                                                            l_cmdDatabase.CommandText = m_GetSqlForNtf(l_ntfNotificationEntity, ref l_cmdDatabase, p_hashParams["STMTFORMAT"].ToString());
                                                            l_objParameters = Type.Missing;
                                                            l_rcdDatabase = l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                                                            l_iNtfIdIndex = (int)l_rcdDatabase["IDNTF"];
                                                        }
                                                        else
                                                        {
                                                            l_cmdDatabase.CommandText = m_GetSqlForNtf(l_ntfNotificationEntity, ref l_cmdDatabase, p_hashParams["STMTFORMAT"].ToString());
                                                            l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("IDNTF", ADODB.DataTypeEnum.adNumeric,
                                                                ADODB.ParameterDirectionEnum.adParamOutput, 0, Type.Missing));
                                                            l_objParameters = Type.Missing;
                                                            l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                            l_iNtfIdIndex = (int)l_cmdDatabase.Parameters["IDNTF"].Value;
                                                        }

                                                        // Code: Clear parameters if existing.
                                                        for (int i = l_cmdDatabase.Parameters.Count - 1; i >= 0; i--) l_cmdDatabase.Parameters.Delete(i);
                                                    }
                                                    else
                                                    {
                                                        // With an existing header, that header's entries
                                                        // whose BTCINTERNE is _NO_MVT_SAGE_ are deleted
                                                        // before the new entries are inserted. The delete is
                                                        // skipped when l_strCheckPath equals that value.
                                                        if (l_strCheckPath != "_NO_MVT_SAGE_")
                                                        {
                                                            l_cmdDatabase.CommandText = "DELETE FROM DTSACCTNTF_ENTRY WHERE BTCINTERNE = '_NO_MVT_SAGE_' AND IDNTF = " + l_iNtfIdIndex.ToString();
                                                            l_objParameters = Type.Missing;
                                                            l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                                                        }
                                                    }

                                                    // Account referential check. The local account is
                                                    // looked up in DTSPAYCPTE, and the stored owner, BIC
                                                    // and currency are compared with this notification's
                                                    // values, using the currency in upper case.
                                                    boolUnknownLocalAccount = false;
                                                    strLocalAccountCurrency = "";
                                                    strLocalAccountAggrementId = "";
                                                    strLocalAccountBIC = "";
                                                    strLocalAccountCurrencyConvert = l_ntfNotificationEntity.AccountCurrency.ToUpper();

                                                    l_cmdDatabase.CommandText = "SELECT DEVISE,VPNAME,CODEAGENCE FROM DTSPAYCPTE WHERE COMPTE = ?";
                                                    l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_ntfNotificationEntity.NtfLocalAccountId));
                                                    l_objParameters = Type.Missing;

                                                    l_rcdDatabase = l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                                                    // The parameter is deleted by name right after
                                                    // Execute, so the command is free for the next
                                                    // statement while the recordset is still being read.
                                                    l_cmdDatabase.Parameters.Delete("COMPTE");

                                                    // A found row supplies the stored currency, owner id
                                                    // and BIC. No row marks the account as unknown so
                                                    // that it gets inserted.
                                                    if (!(l_rcdDatabase.EOF))
                                                    {
                                                        strLocalAccountCurrency = (string)l_rcdDatabase["DEVISE"];
                                                        strLocalAccountAggrementId = (string)l_rcdDatabase["VPNAME"];
                                                        strLocalAccountBIC = (string)l_rcdDatabase["CODEAGENCE"];
                                                    }
                                                    else
                                                    {
                                                        boolUnknownLocalAccount = true;
                                                    }

                                                    l_rcdDatabase.Close();
                                                    l_rcdDatabase = null;

                                                    // An unknown account is inserted as active, with the
                                                    // notification's account id as both number and name,
                                                    // the padded BIC, the upper-case currency, the owner
                                                    // id, and $SYSTEM$ as ACTIONUSER.
                                                    if (boolUnknownLocalAccount)
                                                    {
                                                        l_cmdDatabase.CommandText = "INSERT INTO DTSPAYCPTE(COMPTE, NOM_COMPTE, CODEAGENCE, DEVISE, VPNAME, COMPTE_ACTIF, NON_CONTROLE, CPTEFILEECLATE, CPTECOPYBD, AS_TRANSITION_CPTE, ACTIONUSER) VALUES(?,?,?,?,?,1,0,0,0,0,'$SYSTEM$')";

                                                        l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_ntfNotificationEntity.NtfLocalAccountId));
                                                        l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("NOM_COMPTE", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 30, l_ntfNotificationEntity.NtfLocalAccountId));
                                                        l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 20, BIC));
                                                        l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("DEVISE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, strLocalAccountCurrencyConvert));
                                                        l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, AggrementId));

                                                        l_objParameters = Type.Missing;
                                                        l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                                                        // Code: Clear parameters if existing.
                                                        for (int i = l_cmdDatabase.Parameters.Count - 1; i >= 0; i--) l_cmdDatabase.Parameters.Delete(i);
                                                    }
                                                    else
                                                    {
                                                        // Stored char columns can come back padded with
                                                        // spaces, so the stored owner and BIC are trimmed at
                                                        // the end before comparing. Any difference updates
                                                        // both columns.
                                                        if (string.Compare(strLocalAccountAggrementId.TrimEnd(), AggrementId) != 0 || string.Compare(strLocalAccountBIC.TrimEnd(), BIC) != 0)
                                                        {
                                                            l_cmdDatabase.CommandText = "UPDATE DTSPAYCPTE SET VPNAME = ?, CODEAGENCE = ? WHERE COMPTE = ?";

                                                            l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, AggrementId));
                                                            l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 20, BIC));
                                                            l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_ntfNotificationEntity.NtfLocalAccountId));

                                                            l_objParameters = Type.Missing;
                                                            l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                                                            // Code: Clear parameters if existing.
                                                            for (int i = l_cmdDatabase.Parameters.Count - 1; i >= 0; i--) l_cmdDatabase.Parameters.Delete(i);

                                                        }

                                                        // When the stored currency differs from the
                                                        // notification currency, the account and currency
                                                        // pair is added to DTSPAYCPTE_CURRENCY unless a row
                                                        // already exists. For example, stored EUR with
                                                        // notification usd adds the account with USD.
                                                        // boolUnknownLocalAccount is reused here as the
                                                        // not-found flag.
                                                        if (string.Compare(strLocalAccountCurrency, strLocalAccountCurrencyConvert) != 0)
                                                        {
                                                            boolUnknownLocalAccount = false;
                                                            l_cmdDatabase.CommandText = "SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE COMPTE = ? AND DEVISE = ?";
                                                            l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_ntfNotificationEntity.NtfLocalAccountId));
                                                            l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("DEVISE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, strLocalAccountCurrencyConvert));


                                                            l_objParameters = Type.Missing;
                                                            l_rcdDatabase = l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                                                            l_cmdDatabase.Parameters.Delete("COMPTE");
                                                            l_cmdDatabase.Parameters.Delete("DEVISE");

                                                            if ((int)l_rcdDatabase["CNT"] == 0) boolUnknownLocalAccount = true;

                                                            l_rcdDatabase.Close();
                                                            l_rcdDatabase = null;

                                                            if (boolUnknownLocalAccount)
                                                            {
                                                                l_cmdDatabase.CommandText = "INSERT INTO DTSPAYCPTE_CURRENCY(COMPTE, DEVISE) VALUES (?,?)";
                                                                l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_ntfNotificationEntity.NtfLocalAccountId));
                                                                l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("DEVISE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, strLocalAccountCurrencyConvert));
                                                                l_objParameters = Type.Missing;
                                                                l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                                                                // Code: Clear parameters if existing.
                                                                for (int i = l_cmdDatabase.Parameters.Count - 1; i >= 0; i--) l_cmdDatabase.Parameters.Delete(i);
                                                            }

                                                        }
                                                    }

                                                    // Replay of the temp file. Each line is one SQL
                                                    // statement written during parsing, executed in file
                                                    // order inside the open transaction.
                                                    using (StreamReader l_streamReaderNtf = new StreamReader(l_strNtfPathNtfTemp))
                                                    {
                                                        // Id of the last inserted entry. Child lines get it
                                                        // in place of $$IDENTRY$$, so an entry line must set
                                                        // it before any child line is read.
                                                        int l_iIdEntry = 0;
                                                        // Child statements of the current entry are batched
                                                        // into three blocks, for details, charges and
                                                        // interest, and each block runs as one command.
                                                        StringBuilder l_strBuilderSqlInsertEntryDetails = new StringBuilder(2048);
                                                        StringBuilder l_strBuilderSqlInsertEntryCharges = new StringBuilder(2048);
                                                        StringBuilder l_strBuilderSqlInsertEntryInterest = new StringBuilder(2048);
                                                        while (l_streamReaderNtf.EndOfStream == false)
                                                        {
                                                            string l_strSqlLine = l_streamReaderNtf.ReadLine();
                                                            // The trailing space in the prefix means only the
                                                            // entry table itself matches, not a longer table
                                                            // name that starts with the same letters.
                                                            if (l_strSqlLine.StartsWith("INSERT INTO DTSACCTNTF_ENTRY "))
                                                            {
                                                                // Before a new entry is inserted, the batched child
                                                                // statements of the previous entry are executed:
                                                                // details first, then charges, then interest.
                                                                if (l_strBuilderSqlInsertEntryDetails.Length > 0)
                                                                {
                                                                    // The details batch is wrapped with a declaration
                                                                    // chosen by DsnFiType: a table variable
                                                                    // @InsertedEntryDetails when it is 1, and a
                                                                    // NUMBER(16) variable l_iIdEntryDetails otherwise,
                                                                    // followed by BEGIN and END. The charges and
                                                                    // interest batches get only BEGIN and END.
                                                                    l_cmdDatabase.CommandText = (DsnFiType == 1 ? "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n" : "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n") + "BEGIN\r\n" + l_strBuilderSqlInsertEntryDetails.ToString() + "\r\nEND;";
                                                                    l_objParameters = Type.Missing;
                                                                    l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                    l_strBuilderSqlInsertEntryDetails.Clear();
                                                                }

                                                                if (l_strBuilderSqlInsertEntryCharges.Length > 0)
                                                                {
                                                                    l_cmdDatabase.CommandText = "BEGIN\r\n" + l_strBuilderSqlInsertEntryCharges.ToString() + "\r\nEND;";
                                                                    l_objParameters = Type.Missing;
                                                                    l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                    l_strBuilderSqlInsertEntryCharges.Clear();
                                                                }

                                                                if (l_strBuilderSqlInsertEntryInterest.Length > 0)
                                                                {
                                                                    l_cmdDatabase.CommandText = "BEGIN\r\n" + l_strBuilderSqlInsertEntryInterest.ToString() + "\r\nEND;";
                                                                    l_objParameters = Type.Missing;
                                                                    l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                    l_strBuilderSqlInsertEntryInterest.Clear();
                                                                }

                                                                // The entry line gets the header id in place of
                                                                // $$IDNTF$$. Its IDENTRY comes back as a recordset
                                                                // column when DsnFiType is 1, or otherwise through
                                                                // an IDENTRY output parameter, which is then deleted
                                                                // with the other parameters.
                                                                if (DsnFiType == 1)
                                                                {
                                                                    l_cmdDatabase.CommandText = l_strSqlLine.Replace("$$IDNTF$$", l_iNtfIdIndex.ToString());
                                                                    l_objParameters = Type.Missing;
                                                                    l_rcdDatabase = l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                                                                    l_iIdEntry = (int)l_rcdDatabase["IDENTRY"];
                                                                    l_rcdDatabase.Close();
                                                                    l_rcdDatabase = null;
                                                                }
                                                                else
                                                                {
                                                                    l_cmdDatabase.CommandText = l_strSqlLine.Replace("$$IDNTF$$", l_iNtfIdIndex.ToString());
                                                                    l_cmdDatabase.Parameters.Append(l_cmdDatabase.CreateParameter("IDENTRY", ADODB.DataTypeEnum.adNumeric,
                                                                        ADODB.ParameterDirectionEnum.adParamOutput, 0, Type.Missing));
                                                                    l_objParameters = Type.Missing;
                                                                    l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                    l_iIdEntry = (int)l_cmdDatabase.Parameters["IDENTRY"].Value;
                                                                }

                                                                // Code: Clear parameters if existing.
                                                                for (int i = l_cmdDatabase.Parameters.Count - 1; i >= 0; i--) l_cmdDatabase.Parameters.Delete(i);
                                                            }
                                                            else
                                                            {
                                                                // Other lines are sorted by the table name they
                                                                // contain: DTSACCTNTF_E_CHRGS to charges,
                                                                // DTSACCTNTF_E_INTEREST to interest, and the rest to
                                                                // details. Each line gets the current entry id and a
                                                                // closing semicolon.
                                                                if (l_strSqlLine.Contains("DTSACCTNTF_E_CHRGS"))
                                                                {
                                                                    l_strBuilderSqlInsertEntryCharges.Append(l_strSqlLine.Replace("$$IDENTRY$$", l_iIdEntry.ToString()));
                                                                    l_strBuilderSqlInsertEntryCharges.Append(";");
                                                                }
                                                                else if (l_strSqlLine.Contains("DTSACCTNTF_E_INTEREST"))
                                                                {
                                                                    l_strBuilderSqlInsertEntryInterest.Append(l_strSqlLine.Replace("$$IDENTRY$$", l_iIdEntry.ToString()));
                                                                    l_strBuilderSqlInsertEntryInterest.Append(";");
                                                                }
                                                                else
                                                                {
                                                                    l_strBuilderSqlInsertEntryDetails.Append(l_strSqlLine.Replace("$$IDENTRY$$", l_iIdEntry.ToString()));
                                                                    l_strBuilderSqlInsertEntryDetails.Append(";");
                                                                }

                                                                // Batches are otherwise flushed only when the next
                                                                // entry line arrives, so the last entry's children
                                                                // are executed here once the file has been read to
                                                                // its end.
                                                                if (l_streamReaderNtf.EndOfStream)
                                                                {
                                                                    if (l_strBuilderSqlInsertEntryDetails.Length > 0)
                                                                    {
                                                                        l_cmdDatabase.CommandText = (DsnFiType == 1 ? "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n" : "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n") + "BEGIN\r\n" + l_strBuilderSqlInsertEntryDetails.ToString() + "\r\nEND;";
                                                                        l_objParameters = Type.Missing;
                                                                        l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                        l_strBuilderSqlInsertEntryDetails.Clear();
                                                                    }

                                                                    if (l_strBuilderSqlInsertEntryCharges.Length > 0)
                                                                    {
                                                                        l_cmdDatabase.CommandText = "BEGIN\r\n" + l_strBuilderSqlInsertEntryCharges.ToString() + "\r\nEND;";
                                                                        l_objParameters = Type.Missing;
                                                                        l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                        l_strBuilderSqlInsertEntryCharges.Clear();
                                                                    }

                                                                    if (l_strBuilderSqlInsertEntryInterest.Length > 0)
                                                                    {
                                                                        l_cmdDatabase.CommandText = "BEGIN\r\n" + l_strBuilderSqlInsertEntryInterest.ToString() + "\r\nEND;";
                                                                        l_objParameters = Type.Missing;
                                                                        l_cmdDatabase.Execute(out l_objRecordsAffected, ref l_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                                                        l_strBuilderSqlInsertEntryInterest.Clear();
                                                                    }

                                                                }
                                                            }
                                                        }
                                                    }

                                                    // All statements of this notification commit
                                                    // together. Setting the level back to 0 keeps the
                                                    // catch blocks from rolling back a finished
                                                    // transaction.
                                                    l_cnxnDatabase.CommitTrans();
                                                    l_iPreviousTrans = 0;
                                                    // Code: End Transaction
                                                    #endregion

                                                    if (l_iNtfFaulty > 0 || l_iNtfCreated > 0) l_streamReport.Write(",");
                                                    // The notification is counted and reported as
                                                    // integrated with no error text. The comma written
                                                    // just above separates it from earlier items in the
                                                    // list.
                                                    l_iNtfCreated++;
                                                    m_GenRpt(l_streamReport, l_ntfNotificationEntity, null);
                                                    // A fresh temp writer truncates the SQL file for the
                                                    // next notification, and a new entity receives the
                                                    // next notification's values.
                                                    l_streamNtf = new StreamWriter(l_strNtfPathNtfTemp, false);
                                                    l_ntfNotificationEntity = null;
                                                    l_ntfNotificationEntity = new Notification();

                                                }
                                            }
                                        }
                                        catch (Exception e)
                                        {
                                            // The reader path at the moment of failure is kept for
                                            // the report, for example
                                            // Notification[0].Entry[2].Amount.
                                            string l_strPathRead = (l_jsonReader.Path != null ? l_jsonReader.Path : "");

                                            // Skip and Read move the reader out of nested content
                                            // until it is at depth 3 or less. With the
                                            // Notification array under the root object, that is
                                            // the level of a notification's own properties.
                                            while (l_jsonReader.Depth > 3)
                                            {
                                                l_jsonReader.Skip();
                                                l_jsonReader.Read();
                                            }

                                            // If the failure came before the notification's
                                            // EndObject, the remaining notification-level
                                            // properties are read into the entity up to the next
                                            // EndObject, so the report still shows its header
                                            // values.
                                            if (!l_bCheckBeginTag)
                                            {
                                                string l_strPropName = "";
                                                while (l_jsonReader.Read())
                                                {

                                                    if (!string.IsNullOrEmpty(l_strPropName))
                                                    {
                                                        PropertyInfo l_propReflect = l_ntfNotificationEntity.GetType().GetProperty(l_strPropName);
                                                        if (l_propReflect != null)
                                                        {
                                                            if (Debug) Console.WriteLine("\t\t" + "Notification" + " -> " + "PropertyName :[" + l_strPropName + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                            l_propReflect.SetValue(l_ntfNotificationEntity, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                            l_strPropName = "";
                                                        }
                                                        else
                                                        {
                                                            if (Debug) Console.WriteLine("\t\t" + l_strPropName + " does not exist for " + "Notification" + " level.");
                                                        }
                                                    }

                                                    if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strPropName = l_jsonReader.Value.ToString();

                                                    if (l_jsonReader.TokenType.ToString() == "EndObject")
                                                    {
                                                        break;
                                                    }
                                                }
                                            }
                                            // Code: Increment counter of faulty records
                                            if (l_iNtfFaulty > 0 || l_iNtfCreated > 0) l_streamReport.Write(",");
                                            // The rejected notification is reported with its
                                            // values so far and an error text made of the reader
                                            // path and the message, for example [Notification[0]]
                                            // [BTC code list is empty.].
                                            l_iNtfFaulty++;
                                            m_GenRpt(l_streamReport, l_ntfNotificationEntity, "[" + l_strPathRead + "] [" + e.Message + "]");

                                            // All per-notification state is reset, including
                                            // collections a failure left half filled, so the next
                                            // notification starts from empty lists and
                                            // dictionaries.
                                            l_ntfNotificationEntity = null;
                                            l_ntfNotificationEntity = new Notification();
                                            l_listEntryDetailsNtf.Clear();
                                            l_listEntryChargesNtf.Clear();
                                            l_listEntryInterestNtf.Clear();
                                            l_listEntryDetailsChargesNtf.Clear();
                                            l_listEntryDetailsInterestNtf.Clear();
                                            l_dicEntryDetailsChargesNtf.Clear();
                                            l_dicEntryDetailsInterestNtf.Clear();
                                            // Only a transaction begun for this notification is
                                            // rolled back. Failures during parsing happen before
                                            // BeginTrans, so there is nothing to undo for them.
                                            if (l_iPreviousTrans != 0)
                                            {
                                                l_cnxnDatabase.RollbackTrans();
                                                l_iPreviousTrans = 0;
                                            }
                                            // Code: Clear parameters if existing.
                                            for (int i = l_cmdDatabase.Parameters.Count - 1; i >= 0; i--) l_cmdDatabase.Parameters.Delete(i);

                                            // The temp writer is closed and set to null so the
                                            // next notification start creates a new one, which
                                            // truncates the partial SQL.
                                            if (l_streamNtf != null)
                                            {
                                                l_streamNtf.Close();
                                                l_streamNtf.Dispose();
                                                l_streamNtf = null;
                                            }
                                        }
                                    }
                                    #endregion

                                    #region Code: Root part
                                    // Code: We extract the values of the main part of the json (header).

                                    else
                                    {
                                        // Root values use the same pending-name pattern as the
                                        // notification level. They fill l_root with header fields
                                        // such as ErrorCode, ErrorMessage and ErrorString, which
                                        // are checked after all files have been read.
                                        if (!string.IsNullOrEmpty(l_strProp))
                                        {
                                            PropertyInfo l_propReflect = l_root.GetType().GetProperty(l_strProp);
                                            if (l_propReflect != null)
                                            {
                                                if (Debug) Console.WriteLine("\t\t" + "root" + " -> " + "PropertyName :[" + l_strProp + "]" + " Value :[" + l_jsonReader.Value + "]");
                                                l_propReflect.SetValue(l_root, Convert.ChangeType(l_jsonReader.Value, l_propReflect.PropertyType, CultureInfo.InvariantCulture));
                                                l_strProp = "";
                                            }
                                            else
                                            {
                                                if (Debug) Console.WriteLine("\t\t" + l_strProp + " does not exist for " + "root" + " level.");
                                            }
                                        }

                                        if (l_jsonReader.TokenType.ToString() == "PropertyName") l_strProp = l_jsonReader.Value.ToString();
                                    }
                                    #endregion

                                    // Once the Notification array has ended, reading of this file
                                    // stops, so root properties placed after the array are not
                                    // read.
                                    if (string.Compare(l_jsonReader.Path, "Notification") == 0 && l_jsonReader.TokenType.ToString() == "EndArray")
                                    {
                                        break;
                                    }

                                }
                            }
                        }
                    }
                }
                // Closes notification_list. If no notification was created or rejected and the
                // root carries an ErrorCode, its ErrorMessage and ErrorString are raised as the
                // run's error.
                l_streamReport.Write("]");
                if (l_iNtfFaulty == 0 && l_iNtfCreated == 0)
                {
                    if (!string.IsNullOrWhiteSpace(l_root.ErrorCode))
                    {
                        throw new Exception("ErrorMessage [" + (string.IsNullOrWhiteSpace(l_root.ErrorMessage) ? "" : l_root.ErrorMessage) + "] ErrorString [" +
                            (string.IsNullOrWhiteSpace(l_root.ErrorString) ? "" : l_root.ErrorString) + "]");
                    }
                }
                // StreamWriter.Write formats the totals into the report before the closing brace.
                // For example, 3 created and 1 rejected in mode 1 give ,"nbrntfcreated": "3",
                // "nbrntfrejected": "1", "mode": "1".
                l_streamReport.Write(",\"nbrntfcreated\": \"{0}\", \"nbrntfrejected\": \"{1}\", \"mode\": \"{2}\"", l_iNtfCreated, l_iNtfFaulty, p_hashParams["STMTMODE"]);
                l_streamReport.Write("}");
                l_cnxnDatabase.Close();
            }
            catch (Exception e)
            {
                // An error outside a single notification ends the run, for example an unknown
                // mode, an unreadable file or a failure while writing the report. Any open
                // transaction is rolled back and the connection closed, then a new exception
                // carrying only the original message goes to the caller.
                if (Debug) Console.WriteLine("RecordJob error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                if ((l_cnxnDatabase != null) && (l_cnxnDatabase.State == (int)ObjectStateEnum.adStateOpen))
                {
                    if (l_iPreviousTrans != 0) l_cnxnDatabase.RollbackTrans();
                    l_cnxnDatabase.Close();
                }
                throw new Exception(e.Message);
            }
            finally
            {
                // Both writers are closed whatever happened. The temp SQL file is deleted unless
                // Debug is on, in which case it stays in the temp folder.
                if (l_streamReport != null)
                {
                    l_streamReport.Close();
                    l_streamReport.Dispose();
                }
                if (l_streamNtf != null)
                {
                    l_streamNtf.Close();
                    l_streamNtf.Dispose();
                }

                if (!Debug)
                {
                    if (File.Exists(l_strNtfPathNtfTemp)) File.Delete(l_strNtfPathNtfTemp);
                }
            }
        }
        #endregion 

    }
}

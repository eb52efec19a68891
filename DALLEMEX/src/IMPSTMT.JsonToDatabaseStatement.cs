/*
 * Streams one or more JSON statement files token by token and loads each statement into the
 * database through ADO, writing a JSON report of created and rejected statements. Properties are
 * copied into Statement, Entry, EntryDetails and the charge and interest objects by reflection:
 * each PropertyName token's name is paired with the value token that follows it. Each finished
 * entry's insert SQL is spooled to a temporary file. When a statement object ends, a single
 * transaction writes the statement, account referential rows, the replayed entry SQL with
 * generated identifiers, and balances. A failing statement is rolled back, reported as rejected,
 * and reading resumes at the next statement.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Resources;
using System.Globalization;
using System.IO;
using ADODB;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Expects p_hashParams to hold IDJOB, STMTMODE (boxed int 0, 1 or 2), STMTFORMAT,
        /// STMTOUTFILE, STMTCONTINUITY and STMTINTEGRITY (boxed ints, 1 enables the check).
        /// p_strReportFile is created and overwritten with the JSON report. Failures inside one
        /// statement are caught per statement and counted as rejections. Any other failure rolls
        /// back the open transaction, closes the connection and surfaces as a new Exception
        /// carrying only the original message.
        /// </summary>
        private void m_RunJsonToDatabaseRdc(Hashtable p_hashParams, string p_strReportFile)
        {
            // A single connection serves every statement of every input file; each statement gets
            // its own BeginTrans/CommitTrans pair on it.
            Connection oConnForRdc = new Connection();
            // A single command is reused for every SQL call. Its Parameters collection is emptied
            // after each use, because "?" placeholders bind by position and leftover parameters
            // would shift every later binding.
            Command oCmdForRdc = new Command();
            // Holds whichever recordset the last query returned (new statement id, entry id,
            // account lookup, currency count); it is closed and nulled once read.
            Recordset oRdsForRdc = null;
            // Receives the report as it is built: a header, then one item per statement separated
            // by commas, then totals; it is closed in the finally block.
            StreamWriter ofileReport = null;
            // Writer for the temporary SQL spool. It is null between a rejected statement and the
            // start of the next one, and is reopened in truncating mode for every statement.
            StreamWriter ofileSql = null;
            // Accumulates the statement-level properties of the statement currently being read; it
            // is replaced by a fresh instance after each created or rejected statement so no value
            // carries over.
            Statement oStatement = new Statement();
            // Receives top-level properties found outside the Statement array; its ErrorCode,
            // ErrorMessage and ErrorString are checked when no statement was read at all.
            Root oRoot = new Root();

            // Details of the entry currently being read; cleared when the Entry array starts and
            // after the entry's SQL is written.
            List<EntryDetails> listEntryDetails = new List<EntryDetails>();
            // Charges per detail, keyed by the detail object's GetHashCode so they can be found
            // again when the owning entry is written. Dictionary.Add throws on a repeated key,
            // which rejects the statement.
            Dictionary<int, List<EntryDetailsCharges>> dictEntryDetailsCharges = new Dictionary<int, List<EntryDetailsCharges>>();
            // Interest per detail, keyed the same way and filled and emptied at the same points as
            // the charges dictionary.
            Dictionary<int, List<EntryDetailsInterest>> dictEntryDetailsInterest = new Dictionary<int, List<EntryDetailsInterest>>();
            // Charges attached directly to the current entry rather than to one of its details;
            // written after all details, then cleared.
            List<EntryCharges> listEntryCharges = new List<EntryCharges>();
            // Interest attached directly to the current entry; written last for that entry, then
            // cleared.
            List<EntryInterest> listEntryInterest = new List<EntryInterest>();
            // Buffer for the charges of the detail currently being read. It is copied into
            // dictEntryDetailsCharges when that detail closes and cleared so the next detail
            // starts empty.
            List<EntryDetailsCharges> lEntryDetailsCharges = new List<EntryDetailsCharges>();
            // Buffer for the interest of the detail currently being read, copied and cleared at
            // the same point as the charges buffer.
            List<EntryDetailsInterest> lEntryDetailsInterest = new List<EntryDetailsInterest>();

            object oRecordsAffected;
            // Nonzero while a statement transaction is open (ADO BeginTrans returns the nesting
            // level). Both catch blocks roll back only when it is nonzero, and it is reset to 0
            // right after commit or rollback.
            int iTrans = 0;
            // Count of rejected statements; written into the report totals and also used to decide
            // whether a comma must precede the next report item.
            int iCtrlRejected = 0;
            // Count of created statements; together with iCtrlRejected it decides the comma
            // separator and whether root-level errors are raised.
            int iCtrlCreated = 0;
            // Set when a statement's closing EndObject has been reached. The per-statement catch
            // uses it to decide whether the statement's remaining properties still have to be read
            // from the stream.
            bool bNewStatement = false;
            // Set when any entry of the current statement has BankTransactionInternalCode
            // "$TRANSCO$"; it triggers m_GetBtcInternalCode before commit.
            bool bIsBTC = false;

            // Spool path in the user temp folder built from the job id; for IDJOB 42 it is
            // "<temp>\42_request.out". GetTempPath ends with a separator, so plain concatenation
            // is enough. It is deleted in finally unless Debug is set.
            string strSqlStmtForEntry = System.IO.Path.GetTempPath() + p_hashParams["IDJOB"].ToString() + "_request.out";

            try
            {

                // Only modes 0, 1 and 2 are accepted; anything else aborts the whole run before
                // any file is opened. The (int) cast also throws if the value is not a boxed int.
                if ((int)p_hashParams["STMTMODE"] != 0
                    && (int)p_hashParams["STMTMODE"] != 1
                    && (int)p_hashParams["STMTMODE"] != 2
                    )
                    throw new Exception(String.Format("Import mode unknown [{0}]", p_hashParams["STMTMODE"]));

                // The report is created before the database is reached, so the finally block can
                // always close it even when the connection fails.
                ofileReport = new StreamWriter(p_strReportFile);

                // Client-side cursors are used so returned recordsets can be read after execution,
                // including the identity values read back as the first recordset row.
                oConnForRdc.CursorLocation = CursorLocationEnum.adUseClient;
                // DsnFiType 1 also selects the branches that read generated ids from returned
                // recordsets and declare a T-SQL table variable. Other values use output
                // parameters and a PL/SQL style NUMBER declaration.
                if (DsnFiType == 1)
                    oConnForRdc.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted;
                // Opens with the DsnFi connection string, empty user and password, and options -1
                // (unspecified).
                oConnForRdc.Open(DsnFi, "", "", -1);
                // Every later CommandText runs on this connection and therefore inside whatever
                // transaction is currently open on it.
                oCmdForRdc.ActiveConnection = oConnForRdc;

                //Write the header
                ofileReport.Write("{\"statement_list\": [");

                JsonSerializer serializer = new JsonSerializer();
                // Ordered list of the files to read, filled by the format test below; every file
                // is processed with the same loop and shares the connection, report and counters.
                List<string> lListStmtOutFile = new List<string>();
                // For CAMT053 the input is split into numbered files. STMTOUTFILE.0, STMTOUTFILE.1
                // and so on are collected until the first missing index; if .0 and .1 exist and .2
                // does not, two files are read and .3 is never checked. The comparison is
                // case-sensitive.
                if(String.Compare(p_hashParams["STMTFORMAT"].ToString(), "CAMT053") == 0)
                {
                    // Stays true while the probe at the current index finds a file; the first miss
                    // stops the probing.
                    bool bNext = true;
                    int iStmtFile = 0;
                    while (bNext)
                    {
                        // If STMTOUTFILE.0 itself is missing, the list stays empty and the run
                        // ends with an empty statement_list and zero counts.
                        if (File.Exists(p_hashParams["STMTOUTFILE"].ToString()+"."+ iStmtFile.ToString()))
                            lListStmtOutFile.Add(p_hashParams["STMTOUTFILE"].ToString()+"."+ iStmtFile.ToString() );
                        else
                            bNext = false;
                        // The index advances after every probe, including the failed one that ends
                        // the loop.
                        iStmtFile++;
                    }
                }
                else
                {
                    // Any other format is read from STMTOUTFILE exactly as named, with no numeric
                    // suffix.
                    lListStmtOutFile.Add(p_hashParams["STMTOUTFILE"].ToString());
                }

                // icLcl, declared just below, restarts at 0 for every file because each file has
                // its own Statement array starting at index 0.
                foreach (string strStmtOutFile in lListStmtOutFile)
                { 
                    //Statement file is pretty simple (flat object) so we don't delegate to the Deserializer.
                    //If we wanted to deserialize, be careful : Statement.Entry has missing attributes if no mvt.

                    int icLcl = 0;
                    // FileMode.Open throws if the file vanished after being listed; this happens
                    // outside the per-statement try, so it aborts the whole run.
                    using (System.IO.FileStream fileStmt = System.IO.File.Open(strStmtOutFile, System.IO.FileMode.Open))
                    {
                        using (System.IO.StreamReader fileStmtReader = new System.IO.StreamReader(fileStmt))
                        {
                            using (JsonTextReader reader = new JsonTextReader(fileStmtReader))
                            {
                                // Name of the last root-level PropertyName seen; the value token
                                // that follows is assigned to the same-named property of oRoot.
                                string strProp = "";
                                // Outer token loop for one file. Tokens outside a statement object
                                // feed oRoot. When the start of Statement[icLcl] is seen, the
                                // per-statement block takes over and normally reads every
                                // following statement itself.
                                while (reader.Read())
                                {
                                    // JsonTextReader.Path for the start of the first array element
                                    // is "Statement[0]". Matching on icLcl means only the next
                                    // expected element starts the block, never a nested object.
                                    if (String.Compare(reader.Path, "Statement[" + icLcl.ToString() + "]") == 0
                                        && reader.TokenType.ToString() == "StartObject"
                                        )
                                    {
                                        // Everything for one statement runs inside this try. Any
                                        // exception, whether a parse, conversion or SQL error or
                                        // an explicit throw, rejects that statement alone and
                                        // reading continues with the next one.
                                        try
                                        {
                                            // Advanced immediately, so a later StartObject at
                                            // "Statement[1]" is recognised as the next statement.
                                            icLcl += 1;
                                            // Cleared for every statement entered through the
                                            // outer loop; the catch relies on it to know whether
                                            // the statement's end was already reached.
                                            bNewStatement = false;
                                            // Signed sum of this statement's entry amounts:
                                            // credits add, debits subtract. With a 100 credit and
                                            // a 30 debit it ends at 70. It is compared with the
                                            // balances when STMTINTEGRITY is 1.
                                            decimal dTotalTrxperSt = 0;
                                            // Reset so the "$TRANSCO$" trigger of a previous
                                            // statement never carries over.
                                            bIsBTC = false;
                                            // Created only when no spool writer is open: for the
                                            // first statement, or after a rejection closed it.
                                            // append=false truncates whatever the previous
                                            // statement left.
                                            if (ofileSql == null)
                                                ofileSql = new StreamWriter(strSqlStmtForEntry, false);
                                            // Name of the last statement-level PropertyName seen;
                                            // the value token that follows is assigned to the
                                            // matching Statement property.
                                            string strPropName = "";

                                            // Inner loop reading the statement and, after each
                                            // statement finishes, the statements that follow it in
                                            // the same array, until the Statement array's
                                            // EndArray.
                                            while (reader.Read())
                                            {
                                                //Nouvelle version du STMT
                                                if (String.Compare(reader.Path, "Statement[" + icLcl.ToString() + "]") == 0
                                                    && reader.TokenType.ToString() == "StartObject"
                                                    )
                                                {
                                                    // A further statement element begins; the index
                                                    // advances so the outer loop's match stays aligned
                                                    // if a later rejection hands control back to it.
                                                    icLcl += 1;
                                                }

                                                // The Statement array's EndArray ends the inner
                                                // loop; the outer loop then sees the same token and
                                                // finishes the file.
                                                if ( reader.Path == "Statement")
                                                    if(reader.TokenType.ToString() == "EndArray")
                                                        break;

                                                // Assigns the previous PropertyName's value on the
                                                // next token. This test runs before the name capture
                                                // below, so the value is set one iteration after its
                                                // name. Entry, Charges and Interest are excluded
                                                // because they open nested arrays handled by their
                                                // own loops.
                                                if (!String.IsNullOrEmpty(strPropName) 
                                                    && strPropName != "Entry"
                                                    && strPropName != "Charges"
                                                    && strPropName != "Interest"
                                                    )
                                                {
                                                    // An unknown name finds no property and stays stored
                                                    // until the next PropertyName replaces it, so extra
                                                    // JSON fields are ignored.
                                                    System.Reflection.PropertyInfo pi = oStatement.GetType().GetProperty(strPropName);
                                                    if (pi != null)
                                                    {
                                                        if (Debug) Console.WriteLine("\t\tStatement -> PropertyName :[" + strPropName + "] Value :[" + reader.Value?.ToString() + "]");
                                                        // Converts with the invariant culture, e.g. a float
                                                        // token 125.5 becomes 125.5 in a decimal property. A
                                                        // JSON null for a value-type property makes
                                                        // ChangeType throw, which rejects the statement.
                                                        pi.SetValue(oStatement, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                        strPropName = "";
                                                    }
                                                    else
                                                    {
                                                        if (Debug) Console.WriteLine("\t\t" + strPropName + " does not exist for Statement level.");
                                                    }
                                                }
                                                // Captures the name for the value assignment made on
                                                // the following token.
                                                if (reader.TokenType.ToString() == "PropertyName")
                                                    strPropName = reader.Value.ToString();

                                                //On recupere les lignes d'écriture
                                                if (reader.TokenType.ToString() == "PropertyName"
                                                && reader.Value.ToString() == "Entry")
                                                {
                                                    // Receives the current entry's properties. It is
                                                    // reset after each entry closes, so every entry of
                                                    // the array starts from default values.
                                                    Entry oEntry = new Entry();
                                                    string strPropEntryName = "";
                                                    // Details left from an earlier statement's entries
                                                    // are dropped before this Entry array is read.
                                                    listEntryDetails.Clear();
                                                    // Entry loop: reads the entries of this statement
                                                    // until the Entry array's EndArray, dispatching
                                                    // nested Interest, Charges and EntryDetails arrays
                                                    // to their own loops.
                                                    while (reader.Read())
                                                    {

                                                        // Same deferred name-then-value pattern as the
                                                        // statement level. EntryDetails is excluded because
                                                        // its array is read by its own loop below; Interest
                                                        // and Charges are consumed by their loops before
                                                        // this test sees their values.
                                                        if (!String.IsNullOrEmpty(strPropEntryName) && strPropEntryName != "EntryDetails")
                                                        {
                                                            System.Reflection.PropertyInfo pi = oEntry.GetType().GetProperty(strPropEntryName);
                                                            if (pi != null)
                                                            {
                                                                if (Debug) Console.WriteLine("\t\tEntry -> PropertyName :[" + strPropEntryName + "] Value :[" + reader.Value?.ToString() + "]");
                                                                pi.SetValue(oEntry, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                                strPropEntryName = "";
                                                            }
                                                            else
                                                            {
                                                                if (Debug) Console.WriteLine("\t\t" + strPropEntryName + " does not exist for Entry level.");
                                                            }
                                                        }
                                                        // Records the entry-level name; it also tells the
                                                        // nested loops below which array has just started.
                                                        if (reader.TokenType.ToString() == "PropertyName")
                                                            strPropEntryName = reader.Value.ToString();

                                                        //Eventual interets de l'enregistrement occasionnel.
                                                        if (reader.TokenType.ToString() == "PropertyName"
                                                            && reader.Value.ToString() == "Interest")
                                                        {
                                                            // Interest directly under the entry. Each closed
                                                            // object is added to listEntryInterest, and the loop
                                                            // ends when the token after an EndObject is the
                                                            // array's EndArray.
                                                            EntryInterest oEntryInterest = new EntryInterest();
                                                            string strPropEntryInterest = "";
                                                            // Reads interest tokens with the same deferred
                                                            // name-then-value assignment, keyed by
                                                            // strPropEntryInterest.
                                                            while (reader.Read())
                                                            {
                                                                if (!String.IsNullOrEmpty(strPropEntryName))
                                                                {
                                                                    System.Reflection.PropertyInfo pi = oEntryInterest.GetType().GetProperty(strPropEntryInterest);
                                                                    if (pi != null)
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\tInterest -> PropertyName :[" + strPropEntryInterest + "] Value :[" + reader.Value?.ToString() + "]");
                                                                        pi.SetValue(oEntryInterest, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                                        strPropEntryInterest = "";
                                                                    }
                                                                    else
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + strPropEntryInterest + " does not exist for Interest level.");
                                                                    }
                                                                }
                                                                if (reader.TokenType.ToString() == "PropertyName")
                                                                    strPropEntryInterest = reader.Value.ToString();
                                                                // A finished interest object is stored and a fresh
                                                                // one started. The extra Read looks past the object:
                                                                // EndArray leaves the loop, anything else is the
                                                                // next element's start token, which the loop then
                                                                // moves past.
                                                                if (reader.TokenType.ToString() == "EndObject")
                                                                {
                                                                    if (Debug) Console.WriteLine("EndObject Interest");
                                                                    listEntryInterest.Add(oEntryInterest);
                                                                    oEntryInterest = null;
                                                                    oEntryInterest = new EntryInterest();

                                                                    // Consuming this token here means the caller sees
                                                                    // EndArray, not EndObject, so the entry-level
                                                                    // EndObject test further down is not triggered by an
                                                                    // interest object.
                                                                    reader.Read();
                                                                    if (reader.TokenType.ToString() == "EndArray")
                                                                        break;
                                                                }
                                                            }

                                                        }
                                                        //Eventuelle charges de l'enregistrement occasionnel.
                                                        if (reader.TokenType.ToString() == "PropertyName"
                                                            && reader.Value.ToString() == "Charges")
                                                        {
                                                            // Charges directly under the entry, read exactly
                                                            // like the entry interest array and stored in
                                                            // listEntryCharges.
                                                            EntryCharges oEntryCharges = new EntryCharges();
                                                            string strPropEntryCharges = "";
                                                            while (reader.Read())
                                                            {
                                                                if (!String.IsNullOrEmpty(strPropEntryName))
                                                                {
                                                                    System.Reflection.PropertyInfo pi = oEntryCharges.GetType().GetProperty(strPropEntryCharges);
                                                                    if (pi != null)
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\tCharges -> PropertyName :[" + strPropEntryCharges + "] Value :[" + reader.Value?.ToString() + "]");
                                                                        pi.SetValue(oEntryCharges, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                                        strPropEntryCharges = "";
                                                                    }
                                                                    else
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + strPropEntryCharges + " does not exist for Charges level.");
                                                                    }
                                                                }
                                                                if (reader.TokenType.ToString() == "PropertyName")
                                                                    strPropEntryCharges = reader.Value.ToString();
                                                                // A finished charge object is stored and replaced by
                                                                // a fresh one, using the same look-ahead rule as the
                                                                // interest loop.
                                                                if (reader.TokenType.ToString() == "EndObject")
                                                                {
                                                                    if (Debug) Console.WriteLine("EndObject Charges");
                                                                    listEntryCharges.Add(oEntryCharges);
                                                                    oEntryCharges = null;
                                                                    oEntryCharges = new EntryCharges();
                                                                    // The look-ahead ends the charges loop on EndArray;
                                                                    // the next element's StartObject otherwise simply
                                                                    // starts the next charge.
                                                                    reader.Read();
                                                                    if (reader.TokenType.ToString() == "EndArray")
                                                                        break;
                                                                }
                                                            }
                                                        }

                                                        if (reader.TokenType.ToString() == "PropertyName"
                                                        && reader.Value.ToString() == "EntryDetails")
                                                        {
                                                            // Detail loop. Each detail may hold its own Interest
                                                            // and Charges arrays, which are buffered in
                                                            // lEntryDetailsInterest and lEntryDetailsCharges
                                                            // until the detail's EndObject links them to it.
                                                            EntryDetails oEntryDetails = new EntryDetails();
                                                            string strPropEntryDetailsName = "";
                                                            while (reader.Read())
                                                            {
                                                                // An empty "EntryDetails": [] is the array start
                                                                // followed directly by EndArray, and leaves the loop
                                                                // at once. For a non-empty array the Read moves onto
                                                                // the first element's start token.
                                                                if (reader.TokenType.ToString() == "StartArray")
                                                                {
                                                                    reader.Read();
                                                                    if (reader.TokenType.ToString() == "EndArray")
                                                                        break;
                                                                }
                                                                // Same deferred name-then-value assignment into the
                                                                // current detail, keyed by strPropEntryDetailsName.
                                                                if (!String.IsNullOrEmpty(strPropEntryName))
                                                                {
                                                                    System.Reflection.PropertyInfo pi = oEntryDetails.GetType().GetProperty(strPropEntryDetailsName);
                                                                    if (pi != null)
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\tEntryDetails -> PropertyName :[" + strPropEntryDetailsName + "] Value :[" + reader.Value?.ToString() + "]");
                                                                        pi.SetValue(oEntryDetails, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                                        strPropEntryDetailsName = "";
                                                                    }
                                                                    else
                                                                    {
                                                                        if (Debug) Console.WriteLine("\t\t" + strPropEntryDetailsName + " does not exist for EntryDetails level.");
                                                                    }
                                                                }
                                                                // Records the detail-level name; Interest and
                                                                // Charges names also start the nested loops below.
                                                                if (reader.TokenType.ToString() == "PropertyName")
                                                                    strPropEntryDetailsName = reader.Value.ToString();
                                                                //Eventuels interets de l'enregistrement détaillé.
                                                                if (reader.TokenType.ToString() == "PropertyName"
                                                                    && reader.Value.ToString() == "Interest")
                                                                {
                                                                    // Interest under a detail goes to the temporary
                                                                    // buffer, not to listEntryInterest, so it stays tied
                                                                    // to its own detail.
                                                                    EntryDetailsInterest oEntryDetailsInterest = new EntryDetailsInterest();
                                                                    string strPropEntryDetailsInterestName = "";
                                                                    while (reader.Read())
                                                                    {
                                                                        if (!String.IsNullOrEmpty(strPropEntryName))
                                                                        {
                                                                            System.Reflection.PropertyInfo pi = oEntryDetailsInterest.GetType().GetProperty(strPropEntryDetailsInterestName);
                                                                            if (pi != null)
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\tEntryDetails\\Interest -> PropertyName :[" + strPropEntryDetailsInterestName + "] Value :[" + reader.Value?.ToString() + "]");
                                                                                pi.SetValue(oEntryDetailsInterest, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                                                strPropEntryDetailsInterestName = "";
                                                                            }
                                                                            else
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\t" + strPropEntryDetailsInterestName + " does not exist for EntryDetails\\Interest level.");
                                                                            }
                                                                        }
                                                                        if (reader.TokenType.ToString() == "PropertyName")
                                                                            strPropEntryDetailsInterestName = reader.Value.ToString();
                                                                        // A finished detail-interest object is buffered; the
                                                                        // look-ahead Read ends the loop when the array
                                                                        // closes.
                                                                        if (reader.TokenType.ToString() == "EndObject")
                                                                        {
                                                                            if (Debug) Console.WriteLine("EndObject EntryDetails\\Interest");
                                                                            lEntryDetailsInterest.Add(oEntryDetailsInterest);
                                                                            oEntryDetailsInterest = null;
                                                                            oEntryDetailsInterest = new EntryDetailsInterest();
                                                                            reader.Read();
                                                                            if (reader.TokenType.ToString() == "EndArray")
                                                                                break;
                                                                        }
                                                                    }

                                                                }
                                                                //Eventuelle charges de l'enregistrement détaillé.
                                                                if (reader.TokenType.ToString() == "PropertyName"
                                                                    && reader.Value.ToString() == "Charges")
                                                                {
                                                                    // Charges under a detail, buffered in
                                                                    // lEntryDetailsCharges until the detail closes, with
                                                                    // the same look-ahead rule as the other arrays.
                                                                    EntryDetailsCharges oEntryDetailsCharges = new EntryDetailsCharges();
                                                                    string strPropEntryDetailsChargesName = "";
                                                                    while (reader.Read())
                                                                    {
                                                                        if (!String.IsNullOrEmpty(strPropEntryName))
                                                                        {
                                                                            System.Reflection.PropertyInfo pi = oEntryDetailsCharges.GetType().GetProperty(strPropEntryDetailsChargesName);
                                                                            if (pi != null)
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\tCharges -> PropertyName :[" + strPropEntryDetailsChargesName + "] Value :[" + reader.Value?.ToString() + "]");
                                                                                pi.SetValue(oEntryDetailsCharges, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                                                strPropEntryDetailsChargesName = "";
                                                                            }
                                                                            else
                                                                            {
                                                                                if (Debug) Console.WriteLine("\t\t" + strPropEntryDetailsChargesName + " does not exist for Charges level.");
                                                                            }
                                                                        }
                                                                        if (reader.TokenType.ToString() == "PropertyName")
                                                                            strPropEntryDetailsChargesName = reader.Value.ToString();
                                                                        // A finished detail-charge object is buffered and a
                                                                        // fresh one started; EndArray after it ends this
                                                                        // loop.
                                                                        if (reader.TokenType.ToString() == "EndObject")
                                                                        {
                                                                            if (Debug) Console.WriteLine("EndObject Charges");
                                                                            lEntryDetailsCharges.Add(oEntryDetailsCharges);
                                                                            oEntryDetailsCharges = null;
                                                                            oEntryDetailsCharges = new EntryDetailsCharges();
                                                                            reader.Read();
                                                                            if (reader.TokenType.ToString() == "EndArray")
                                                                                break;
                                                                        }
                                                                    }
                                                                }
                                                                // A finished detail: it joins listEntryDetails, and
                                                                // its buffered charges and interest are copied into
                                                                // new lists keyed by its hash code. The copies are
                                                                // needed because the buffers are cleared right after
                                                                // for the next detail.
                                                                if (reader.TokenType.ToString() == "EndObject")
                                                                {
                                                                    if (Debug) Console.WriteLine("EndObject EntryDetails");
                                                                    listEntryDetails.Add(oEntryDetails);
                                                                    // Both dictionaries get a key for every closed
                                                                    // detail, possibly with an empty list, so the
                                                                    // lookups when the entry is written always find one.
                                                                    dictEntryDetailsCharges.Add(oEntryDetails.GetHashCode(), new List<EntryDetailsCharges>(lEntryDetailsCharges));
                                                                    lEntryDetailsCharges.Clear();
                                                                    dictEntryDetailsInterest.Add(oEntryDetails.GetHashCode(), new List<EntryDetailsInterest>(lEntryDetailsInterest));
                                                                    lEntryDetailsInterest.Clear();
                                                                    oEntryDetails = null;
                                                                    oEntryDetails = new EntryDetails();
                                                                    // Look-ahead past the detail: EndArray ends the
                                                                    // detail loop, otherwise the next detail's
                                                                    // StartObject has been consumed and its first
                                                                    // property follows.
                                                                    reader.Read();
                                                                    if (reader.TokenType.ToString() == "EndArray")
                                                                        break;
                                                                }
                                                            }
                                                        }
                                                        // An entry's EndObject, reached only when no nested
                                                        // loop consumed it. The entry is now complete and
                                                        // its SQL can be written.
                                                        if (reader.TokenType.ToString() == "EndObject")
                                                        {
                                                            // Counts the entry, sets the BTC flag for a
                                                            // "$TRANSCO$" internal code, adds the signed amount
                                                            // to the running total, and spools the entry INSERT.
                                                            // That INSERT must come before its detail, charge
                                                            // and interest lines, because replay assigns the id
                                                            // from each entry INSERT to the lines after it.
                                                            oStatement.StatementNbrEntry += 1;

                                                            if (Debug) Console.WriteLine("EndObject Entry");

                                                            //Signal pour la gestion de l'authenticité
                                                            if (!string.IsNullOrEmpty(oEntry.BankTransactionInternalCode)
                                                                && oEntry.BankTransactionInternalCode == "$TRANSCO$" )
                                                                bIsBTC = true;

                                                            //Storage
                                                            dTotalTrxperSt += oEntry.Amount * (oEntry.CreditIndicator ? 1 : -1);

                                                            //Ecriture entries dans le fichier Sql
                                                            ofileSql.Write(m_GetSqlForEntry(oEntry));

                                                            // For each detail, its own line is followed by its
                                                            // charges and interest, so all of them follow the
                                                            // entry INSERT that the replay ties them to.
                                                            foreach (EntryDetails oEntryDetails in listEntryDetails)
                                                            {
                                                                ofileSql.Write(m_GetSqlForEntryDetails(oEntryDetails));

                                                                // Every closed detail added a key, so with at least
                                                                // one detail this holds and the indexer finds the
                                                                // detail's list.
                                                                if (dictEntryDetailsCharges.Count > 0)
                                                                {
                                                                    foreach (EntryDetailsCharges oEntryDetailsCharges in dictEntryDetailsCharges[oEntryDetails.GetHashCode()])
                                                                    {
                                                                        ofileSql.Write(m_GetSqlForEntryDetailsCharges(oEntryDetailsCharges));
                                                                    }
                                                                    // The consumed lists are cleared and their keys
                                                                    // removed, leaving both dictionaries empty for the
                                                                    // next entry.
                                                                    dictEntryDetailsCharges[oEntryDetails.GetHashCode()].Clear();
                                                                    dictEntryDetailsCharges.Remove(oEntryDetails.GetHashCode());
                                                                }
                                                                if (dictEntryDetailsInterest.Count > 0)
                                                                {
                                                                    foreach (EntryDetailsInterest oEntryDetailsInterest in dictEntryDetailsInterest[oEntryDetails.GetHashCode()])
                                                                    {
                                                                        ofileSql.Write(m_GetSqlForEntryDetailsInterest(oEntryDetailsInterest));
                                                                    }
                                                                    dictEntryDetailsInterest[oEntryDetails.GetHashCode()].Clear();
                                                                    dictEntryDetailsInterest.Remove(oEntryDetails.GetHashCode());

                                                                }
                                                            }
                                                            // Details are cleared only after all their SQL is
                                                            // spooled; the next entry starts with an empty list.
                                                            listEntryDetails.Clear();

                                                            // Entry-level charges are spooled after every detail
                                                            // of the same entry, still before the next entry
                                                            // INSERT.
                                                            foreach (EntryCharges oEntryCharges in listEntryCharges)
                                                            {
                                                                ofileSql.Write(m_GetSqlForEntryCharges(oEntryCharges));
                                                            }
                                                            listEntryCharges.Clear();

                                                            // Entry-level interest is spooled last for this
                                                            // entry.
                                                            foreach (EntryInterest oEntryInterest in listEntryInterest)
                                                            {
                                                                ofileSql.Write(m_GetSqlForEntryInterest(oEntryInterest));
                                                            }
                                                            listEntryInterest.Clear();

                                                            // A new Entry instance is created so that values
                                                            // absent from the next entry keep their defaults
                                                            // instead of inheriting this one's.
                                                            oEntry = null;
                                                            oEntry = new Entry();

                                                            // Look-ahead past the entry: EndArray ends the Entry
                                                            // loop, otherwise the next entry's StartObject has
                                                            // been consumed and its properties follow.
                                                            reader.Read();
                                                            if (reader.TokenType.ToString() == "EndArray")
                                                                break;
                                                        }
                                                    }
                                                }

                                                // The statement's own EndObject. Nested objects'
                                                // EndObject tokens are consumed by their loops, and
                                                // their look-ahead leaves EndArray rather than
                                                // EndObject here, so only the statement end reaches
                                                // this block.
                                                if (reader.TokenType.ToString() == "EndObject")
                                                {
                                                    // Marks that the whole statement has been read, so a
                                                    // later failure in this block does not make the
                                                    // catch read further statement properties.
                                                    bNewStatement = true;

                                                    // Stays 0 unless mode 1's m_AddRdc sets it; 0 means
                                                    // the statement row is inserted below and its
                                                    // generated id read back.
                                                    int iIdStatement = 0;
                                                    if (Debug) Console.WriteLine("EndObject Statement");

                                                    // Closes the spool so its content is flushed to disk
                                                    // before the replay reopens it for reading.
                                                    if (ofileSql != null)
                                                    {
                                                        //Force création mouvement quand seul bal siginifivatif à l'entrée.
                                                        if(oStatement.StatementNbrEntry == 0)
                                                        { 
                                                            // A statement with no entries still gets one spooled
                                                            // movement: a zero-amount EUR credit with entry id 1
                                                            // and reference "_NO_MVT_SAGE_".
                                                            Entry oEntrySage = new Entry();
                                                            oEntrySage.StatementEntryId = 1;
                                                            oEntrySage.CreditIndicator = true;
                                                            oEntrySage.Currency = "EUR";
                                                            oEntrySage.Amount = 0;
                                                            // new DateTime() (DateTime.MinValue) means the date
                                                            // was never set. The movement's dates come from the
                                                            // closing balance date, else the opening balance
                                                            // date, else the creation date.
                                                            if(oStatement.ClosingBalanceDateTime != new DateTime())
                                                            { 
                                                                oEntrySage.BookingDateTime = oStatement.ClosingBalanceDateTime;
                                                                oEntrySage.ValueDateTime = oStatement.ClosingBalanceDateTime;
                                                            }
                                                            else if (oStatement.OpeningBalanceDateTime != new DateTime())
                                                            {
                                                                oEntrySage.BookingDateTime = oStatement.OpeningBalanceDateTime;
                                                                oEntrySage.ValueDateTime = oStatement.OpeningBalanceDateTime;
                                                            }
                                                            else
                                                            {
                                                                oEntrySage.BookingDateTime = oStatement.CreationDateTime;
                                                                oEntrySage.ValueDateTime = oStatement.CreationDateTime;
                                                            }
                                                            // The fixed reference marks this generated zero
                                                            // movement apart from entries read from the file.
                                                            oEntrySage.Reference = "_NO_MVT_SAGE_";

                                                            ofileSql.Write(m_GetSqlForEntry(oEntrySage));

                                                        }


                                                        // Close, Dispose and nulling also stop the finally
                                                        // block from closing the writer a second time.
                                                        ofileSql.Close();
                                                        ofileSql.Dispose();
                                                        ofileSql = null;
                                                    }


                                                    // All database work for this statement, up to
                                                    // CommitTrans, runs in one transaction; iTrans lets
                                                    // either catch roll it back if a later step throws.
                                                    iTrans = oConnForRdc.BeginTrans();
                                                    // Mode 0 calls m_ReplaceRdc, 1 calls m_AddRdc, 2
                                                    // calls m_ErrorRdc, all with the shared command and
                                                    // the parsed statement. The mode was already
                                                    // validated, so one branch always runs.
                                                    if ((int)p_hashParams["STMTMODE"] == 0)
                                                        m_ReplaceRdc(ref oCmdForRdc, oStatement);
                                                    else if ((int)p_hashParams["STMTMODE"] == 1)
                                                    {
                                                        // Only this call receives iIdStatement by reference;
                                                        // a nonzero result skips the statement insert
                                                        // further down.
                                                        m_AddRdc(ref oCmdForRdc, oStatement, ref iIdStatement);
                                                    }
                                                    else if ((int)p_hashParams["STMTMODE"] == 2)
                                                        m_ErrorRdc(ref oCmdForRdc, oStatement);


                                                    //Controle continuite
                                                    if((int)p_hashParams["STMTCONTINUITY"] == 1)
                                                        m_ctrlStmtContinuity(ref oCmdForRdc, oStatement);

                                                    //Controle integrite
                                                    if ((int)p_hashParams["STMTINTEGRITY"] == 1)
                                                    {
                                                        // Integrity rule: signed opening balance plus entry
                                                        // total must equal signed closing balance, compared
                                                        // exactly as decimals. Opening 1000 credit plus
                                                        // entries -250 gives 750; a closing 750 credit
                                                        // passes, a closing 700 throws and the transaction
                                                        // is rolled back.
                                                        if ((oStatement.OpeningBalanceAmount)
                                                            * (oStatement.OpeningBalanceCreditIndicator ? 1 : -1)
                                                            + dTotalTrxperSt != (oStatement.ClosingBalanceAmount)
                                                                * (oStatement.ClosingBalanceCreditIndicator ? 1 : -1)
                                                            )
                                                        {
                                                            throw new Exception("Integrity Error");
                                                        }
                                                    }

                                                    // A blank currency defaults to EUR before the
                                                    // referential and account-table steps use it.
                                                    if (string.IsNullOrWhiteSpace(oStatement.AccountCurrency))
                                                        oStatement.AccountCurrency = "EUR";

                                                    // Copied into locals because properties cannot be
                                                    // passed by ref; m_ManageReferential may change
                                                    // both, and the results are written back into the
                                                    // statement below.
                                                    string strAccountOwner = oStatement.StatementAccountOwner;
                                                    string strBICAccount = oStatement.StatementBICAccount;
                                                    // Receives the owner, BIC, local account id and
                                                    // currency, and runs on the shared command inside
                                                    // the open transaction.
                                                    m_ManageReferential(
                                                        ref strAccountOwner
                                                        , ref strBICAccount
                                                        , oStatement.StatementLocalAccountId
                                                        , oStatement.AccountCurrency
                                                        , ref oCmdForRdc);

                                                    // A BIC of 8 characters or fewer gets "XXX"
                                                    // appended; longer ones stay as they are. "ABCDEFGH"
                                                    // becomes "ABCDEFGHXXX" (11). The check just below
                                                    // then requires exactly 11 characters, so a
                                                    // 5-character value (8 after padding) or a 9- or
                                                    // 10-character value rejects the statement.
                                                    strBICAccount = strBICAccount.Length > 8 ? strBICAccount : strBICAccount + "XXX";
                                                    oStatement.StatementAccountOwner = strAccountOwner;
                                                    oStatement.StatementBICAccount = strBICAccount;

                                                    //DTSPAYCPTE
                                                    if (oStatement.StatementBICAccount.Length != 11)
                                                        throw new Exception("BIC Account inccorect");

                                                    // No id yet: the statement row is inserted with SQL
                                                    // built by m_GetSqlForStmt, and the generated IDSTMT
                                                    // is read back in the form the connection type
                                                    // allows.
                                                    if (iIdStatement == 0)
                                                    {
                                                        if (DsnFiType == 1)
                                                        {
                                                            // With DsnFiType 1 the built SQL returns a recordset
                                                            // whose IDSTMT column holds the new id.
                                                            oCmdForRdc.CommandText = m_GetSqlForStmt(oStatement, ref oCmdForRdc, p_hashParams["STMTFORMAT"].ToString());
                                                            oRdsForRdc = oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, -1);
                                                            // The (int) unbox requires the field value to be a
                                                            // boxed int.
                                                            iIdStatement = (int)oRdsForRdc["IDSTMT"];
                                                        }
                                                        else
                                                        {
                                                            // Otherwise the id comes back through an output
                                                            // parameter named IDSTMT, appended after whatever
                                                            // parameters the builder added.
                                                            oCmdForRdc.CommandText = m_GetSqlForStmt(oStatement, ref oCmdForRdc, p_hashParams["STMTFORMAT"].ToString());
                                                            // Size 0 with adNumeric lets the provider size the
                                                            // output parameter.
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("IDSTMT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamOutput, 0));
                                                            oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            iIdStatement = (int)oCmdForRdc.Parameters["IDSTMT"].Value;
                                                        }
                                                        // Deletes from the highest index down so each
                                                        // Delete(i) refers to a position that still exists;
                                                        // it removes both builder and output parameters.
                                                        for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                            oCmdForRdc.Parameters.Delete(i);
                                                    }

                                                    // Becomes true when the account is missing from
                                                    // DTSPAYCPTE; reused later for the currency-row
                                                    // check.
                                                    bool bNew  = false;
                                                    string strDevise = "";
                                                    string sVPName = "";
                                                    string sCodeAgence = "";
                                                    // Upper-cased currency used in every DTSPAYCPTE and
                                                    // DTSPAYCPTE_CURRENCY comparison and parameter, so
                                                    // "eur" and "EUR" match.
                                                    string sAccountCurrentD = oStatement.AccountCurrency.ToUpper();

                                                    // Looks up the account's main currency, owner and
                                                    // agency code; a missing row makes the account new.
                                                    oCmdForRdc.CommandText = "SELECT DEVISE,VPNAME,CODEAGENCE FROM DTSPAYCPTE WHERE COMPTE = ?";
                                                    oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                    oRdsForRdc = oCmdForRdc.Execute(out oRecordsAffected,Type.Missing, -1);
                                                    oCmdForRdc.Parameters.Delete("COMPTE");

                                                    // EOF on the first read means no row matched COMPTE.
                                                    if (!oRdsForRdc.EOF)
                                                    {
                                                        strDevise = (string)oRdsForRdc["DEVISE"];
                                                        sVPName = (string)oRdsForRdc["VPNAME"];
                                                        sCodeAgence = (string)oRdsForRdc["CODEAGENCE"];
                                                    }
                                                    else
                                                        bNew = true;
                                                    oRdsForRdc.Close();
                                                    oRdsForRdc = null;

                                                    // A new account row takes the statement's currency
                                                    // as its main currency, so the separate currency row
                                                    // and its balance update are skipped later.
                                                    if (bNew)
                                                    {
                                                        // Fixed flags 1,0,0,0,0 and ACTIONUSER '$SYSTEM$'
                                                        // are literals; only the five placeholders are
                                                        // bound.
                                                        oCmdForRdc.CommandText = "INSERT INTO DTSPAYCPTE(COMPTE, NOM_COMPTE, CODEAGENCE, DEVISE, VPNAME, COMPTE_ACTIF, NON_CONTROLE, " +
                                                            "CPTEFILEECLATE, CPTECOPYBD, AS_TRANSITION_CPTE, ACTIONUSER) " +
                                                            "VALUES(?,?,?,?,?,1,0,0,0,0,'$SYSTEM$')";
                                                        // Parameters are appended in placeholder order:
                                                        // COMPTE, NOM_COMPTE (also the account id, size 30),
                                                        // CODEAGENCE (the BIC), DEVISE, VPNAME.
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("NOM_COMPTE", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, oStatement.StatementLocalAccountId));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("CODEAGENCE", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, oStatement.StatementBICAccount));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, sAccountCurrentD));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, oStatement.StatementAccountOwner));
                                                        oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                            oCmdForRdc.Parameters.Delete(i);

                                                    }
                                                    else
                                                    {
                                                        // Stored values are trimmed of trailing spaces
                                                        // before the comparison, so fixed-width padding
                                                        // alone does not cause an update; any real change of
                                                        // owner or BIC does.
                                                        if (String.Compare(sVPName.TrimEnd(), oStatement.StatementAccountOwner) != 0
                                                            || String.Compare(sCodeAgence.TrimEnd(), oStatement.StatementBICAccount) != 0
                                                           )
                                                        {

                                                            // Placeholder order is VPNAME, CODEAGENCE, then
                                                            // COMPTE in the WHERE clause.
                                                            oCmdForRdc.CommandText = "UPDATE DTSPAYCPTE SET VPNAME = ?, CODEAGENCE = ? WHERE COMPTE = ?";
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, oStatement.StatementAccountOwner));
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("CODEAGENCE", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 20, oStatement.StatementBICAccount));
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                            oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                                oCmdForRdc.Parameters.Delete(i);

                                                        }

                                                        // Statement currency differs from the account's main
                                                        // one, so a DTSPAYCPTE_CURRENCY row is required.
                                                        // With main EUR and statement USD, (COMPTE, USD) is
                                                        // counted and inserted when absent.
                                                        if (String.Compare(strDevise, sAccountCurrentD) != 0)
                                                        {
                                                            //see if exist
                                                            bNew = false;
                                                            // COUNT(*) always returns one row, so CNT can be
                                                            // read without an EOF check.
                                                            oCmdForRdc.CommandText = "SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE COMPTE = ? AND DEVISE = ?";
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, sAccountCurrentD));
                                                            oRdsForRdc = oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, -1);
                                                            oCmdForRdc.Parameters.Delete("COMPTE");
                                                            oCmdForRdc.Parameters.Delete("DEVISE");
                                                            // Zero matching rows marks the currency row as
                                                            // missing.
                                                            if ((int)oRdsForRdc["CNT"] == 0)
                                                                bNew = true;
                                                            oRdsForRdc.Close();
                                                            oRdsForRdc = null;

                                                            // The insert runs only for a missing row, so
                                                            // repeated statements in the same currency add no
                                                            // duplicates.
                                                            if (bNew)
                                                            {
                                                                // Inserts only account and currency; balances are
                                                                // set by the currency-row update further down.
                                                                oCmdForRdc.CommandText = "INSERT INTO DTSPAYCPTE_CURRENCY(COMPTE, DEVISE) VALUES (?,?)";
                                                                oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                                oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, sAccountCurrentD));
                                                                oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                                    oCmdForRdc.Parameters.Delete(i);
                                                            }
                                                        }

                                                    }


                                                    //DTSACCTSTMT_ENTRY

                                                    using (System.IO.StreamReader sqlfile = new System.IO.StreamReader(strSqlStmtForEntry))
                                                    {
                                                        // Replay of the spool: each line is one complete SQL
                                                        // statement. An INSERT INTO DTSACCTSTMT_ENTRY line
                                                        // starts a new entry. Other lines are buffered with
                                                        // $$IDENTRY$$ replaced by that entry's generated id,
                                                        // and the buffers are run as blocks before the next
                                                        // entry INSERT and at end of file.
                                                        int iIdE = 0;
                                                        var sbE = new System.Text.StringBuilder(2048);
                                                        var sbD = new System.Text.StringBuilder(2048);
                                                        var sbI = new System.Text.StringBuilder(2048);
                                                        // Lines E1, D1, C1, E2: E1 runs and yields id 501;
                                                        // D1 goes to sbE and C1 to sbD, both with 501; on E2
                                                        // the sbE block runs, then sbD, then E2 yields 502.
                                                        while (sqlfile.EndOfStream != true)
                                                        {
                                                            string sRowP = sqlfile.ReadLine();
                                                            // The trailing space in the prefix keeps other
                                                            // DTSACCTSTMT_ENTRY... table names from matching as
                                                            // an entry INSERT.
                                                            if (sRowP.StartsWith("INSERT INTO DTSACCTSTMT_ENTRY "))
                                                            {
                                                                // Before the new entry runs, the previous entry's
                                                                // buffered lines are executed: detail lines first,
                                                                // then charges, then interest.
                                                                if (sbE.Length > 0)
                                                                {
                                                                    // The detail block is wrapped with a declaration so
                                                                    // its lines can use @InsertedEntryDetails (DsnFiType
                                                                    // 1) or l_iIdEntryDetails (other types) inside one
                                                                    // batch.
                                                                    if(DsnFiType == 1)
                                                                        oCmdForRdc.CommandText = "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n"
                                                                        + "BEGIN\r\n" + sbE.ToString() + "\r\nEND;";
                                                                    else
                                                                        oCmdForRdc.CommandText = "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n"
                                                                        + "BEGIN\r\n" + sbE.ToString() + "\r\nEND;";

                                                                    oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                    sbE.Clear();
                                                                }
                                                                // Charge lines, including any referencing detail ids
                                                                // created by the block above, run as a separate
                                                                // BEGIN ... END batch after it.
                                                                if (sbD.Length > 0)
                                                                {
                                                                    oCmdForRdc.CommandText = "BEGIN\r\n" + sbD.ToString() + "\r\nEND;";
                                                                    oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                    sbD.Clear();
                                                                }
                                                                // Interest lines run last, as their own batch.
                                                                if (sbI.Length > 0)
                                                                {
                                                                    oCmdForRdc.CommandText = "BEGIN\r\n" + sbI.ToString() + "\r\nEND;";
                                                                    oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                    sbI.Clear();
                                                                }


                                                                // The statement id replaces $$IDSTMT$$; with
                                                                // DsnFiType 1 the INSERT returns a recordset whose
                                                                // IDENTRY column is the new entry id.
                                                                if (DsnFiType == 1)
                                                                {
                                                                    // The connection type decides only how IDENTRY is
                                                                    // read; the placeholder substitution is identical in
                                                                    // both branches.
                                                                    oCmdForRdc.CommandText = sRowP.Replace("$$IDSTMT$$", iIdStatement.ToString());
                                                                    oRdsForRdc = oCmdForRdc.Execute(out oRecordsAffected,Type.Missing, -1);
                                                                    iIdE = (int)oRdsForRdc["IDENTRY"];
                                                                    oRdsForRdc.Close();
                                                                    oRdsForRdc = null;
                                                                }
                                                                else
                                                                {
                                                                    // Other connection types return IDENTRY through an
                                                                    // output parameter, which is removed again right
                                                                    // after.
                                                                    oCmdForRdc.CommandText = sRowP.Replace("$$IDSTMT$$", iIdStatement.ToString());
                                                                    oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("IDENTRY", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamOutput, 0));
                                                                    oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                    iIdE = (int)oCmdForRdc.Parameters["IDENTRY"].Value;
                                                                }
                                                                for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                                    oCmdForRdc.Parameters.Delete(i);
                                                            }
                                                            else
                                                            {
                                                                // Lines are routed by table name:
                                                                // DTSACCTSTMT_E_CHRGS to the charges buffer,
                                                                // DTSACCTSTMT_E_INTEREST to the interest buffer,
                                                                // anything else to the detail buffer. Each gets a
                                                                // ";" terminator.
                                                                if (sRowP.Contains("DTSACCTSTMT_E_CHRGS"))
                                                                {
                                                                    sbD.Append(sRowP.Replace("$$IDENTRY$$", iIdE.ToString()));
                                                                    sbD.Append(";");
                                                                }
                                                                else if(sRowP.Contains("DTSACCTSTMT_E_INTEREST"))
                                                                {
                                                                    sbI.Append(sRowP.Replace("$$IDENTRY$$", iIdE.ToString()));
                                                                    sbI.Append(";");
                                                                }
                                                                else
                                                                {
                                                                    sbE.Append(sRowP.Replace("$$IDENTRY$$", iIdE.ToString()));
                                                                    sbE.Append(";");
                                                                }

                                                                // The last buffered lines are flushed when the
                                                                // stream ends here. If the file's last line is an
                                                                // entry INSERT, nothing is buffered, so no flush is
                                                                // needed on that branch.
                                                                if (sqlfile.EndOfStream)
                                                                {
                                                                    if (sbE.Length > 0)
                                                                    {
                                                                        if(DsnFiType == 1)
                                                                            oCmdForRdc.CommandText = "DECLARE \r\n @InsertedEntryDetails table (IDENTRYDETAILS NUMERIC(16)); \r\n"
                                                                            + "BEGIN\r\n" + sbE.ToString() + "\r\nEND;";
                                                                        else
                                                                            oCmdForRdc.CommandText = "DECLARE \r\n l_iIdEntryDetails NUMBER(16); \r\n"
                                                                            + "BEGIN\r\n" + sbE.ToString() + "\r\nEND;";

                                                                        oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                        sbE.Clear();
                                                                    }
                                                                    if (sbD.Length > 0)
                                                                    {
                                                                        oCmdForRdc.CommandText = "BEGIN\r\n" + sbD.ToString() + "\r\nEND;";
                                                                        oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords); 
                                                                        sbD.Clear();
                                                                    }
                                                                    if (sbI.Length > 0)
                                                                    {
                                                                        oCmdForRdc.CommandText = "BEGIN\r\n" + sbI.ToString() + "\r\nEND;";
                                                                        oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                        sbI.Clear();
                                                                    }
                                                                }
                                                            }
                                                        }


                                                    }
                                                    // Balance target: an existing account whose main
                                                    // currency differs from the statement's updates the
                                                    // DTSPAYCPTE_CURRENCY row. A matching currency, or a
                                                    // new account (empty strDevise), updates DTSPAYCPTE
                                                    // itself.
                                                    if (!String.IsNullOrEmpty(strDevise ) 
                                                        && String.Compare(strDevise, sAccountCurrentD) != 0
                                                        )

                                                    {
                                                        // The closing balance is written only if the stored
                                                        // date is older or null, so an earlier statement
                                                        // loaded later cannot overwrite a newer balance.
                                                        // With a stored date of the 10th and a statement
                                                        // dated the 9th, nothing changes.
                                                        oCmdForRdc.CommandText = "UPDATE DTSPAYCPTE_CURRENCY SET SOLDE_COURANT = ?, DATE_SOLDE_FINAL = ? WHERE COMPTE = ? AND DEVISE = ? AND (DATE_SOLDE_FINAL < ? OR DATE_SOLDE_FINAL IS NULL)";
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("SOLDE_COURANT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput,0, oStatement.ClosingBalanceAmount* (oStatement.ClosingBalanceCreditIndicator ? 1 : -1)  ));
                                                        // Parameters[0] is SOLDE_COURANT because the
                                                        // collection was emptied earlier. Scale 5 and
                                                        // precision 19 keep the decimal's fraction digits.
                                                        oCmdForRdc.Parameters[0].NumericScale = 5;
                                                        oCmdForRdc.Parameters[0].Precision = 19;
                                                        // The closing date is bound twice, once for SET and
                                                        // once for the WHERE comparison, because "?"
                                                        // placeholders bind by position, not by name.
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingBalanceDateTime ));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, sAccountCurrentD));
                                                        // Second binding of the closing date, for the
                                                        // DATE_SOLDE_FINAL < ? test.
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingBalanceDateTime ));
                                                        oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                            oCmdForRdc.Parameters.Delete(i);

                                                        // The value balance is written only when an
                                                        // available-balance date was parsed, and only into
                                                        // rows whose DATE_SVALEUR is still null, so once set
                                                        // this code never changes it.
                                                        if (oStatement.ClosingAvailableBalanceDateTime != new DateTime())
                                                        { 
                                                            // Bound in order: SOLDE_VALEUR, DATE_SVALEUR,
                                                            // COMPTE, DEVISE.
                                                            oCmdForRdc.CommandText = "UPDATE DTSPAYCPTE_CURRENCY SET SOLDE_VALEUR = ?, DATE_SVALEUR = ? WHERE COMPTE = ? AND DEVISE = ? AND DATE_SVALEUR IS NULL";
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("SOLDE_VALEUR", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingAvailableBalanceAmount * (oStatement.ClosingAvailableBalanceCreditIndicator ? 1 : -1)));
                                                            oCmdForRdc.Parameters[0].NumericScale = 5;
                                                            oCmdForRdc.Parameters[0].Precision = 19;
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DATE_SVALEUR", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingAvailableBalanceDateTime ));
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, sAccountCurrentD));
                                                            oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                                oCmdForRdc.Parameters.Delete(i);
                                                        }

                                                    }
                                                    else
                                                    {
                                                        // Same rule as the currency-row update, applied to
                                                        // the account row: update only when the stored
                                                        // closing date is older or null.
                                                        oCmdForRdc.CommandText = "UPDATE DTSPAYCPTE SET SOLDE_COURANT = ?, DATE_SOLDE_FINAL = ? WHERE COMPTE = ? AND (DATE_SOLDE_FINAL < ? OR DATE_SOLDE_FINAL IS NULL)";
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("SOLDE_COURANT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingBalanceAmount * (oStatement.ClosingBalanceCreditIndicator ? 1 : -1)));
                                                        oCmdForRdc.Parameters[0].NumericScale = 5;
                                                        oCmdForRdc.Parameters[0].Precision = 19;
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingBalanceDateTime));
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                        // Second binding of the same date for the WHERE
                                                        // comparison; position, not name, decides what each
                                                        // parameter fills.
                                                        oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingBalanceDateTime));
                                                        oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                        for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                            oCmdForRdc.Parameters.Delete(i);

                                                        // As for the currency row, the value balance needs a
                                                        // parsed available-balance date and is written only
                                                        // where DATE_SVALEUR is null.
                                                        if (oStatement.ClosingAvailableBalanceDateTime != new DateTime())
                                                        { 
                                                            // The second parameter fills DATE_SVALEUR by
                                                            // position, although it is named DATE_SOLDE_FINAL;
                                                            // names do not affect "?" binding.
                                                            oCmdForRdc.CommandText = "UPDATE DTSPAYCPTE SET SOLDE_VALEUR = ?, DATE_SVALEUR = ? WHERE COMPTE = ? AND DATE_SVALEUR IS NULL";
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("SOLDE_VALEUR", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingAvailableBalanceAmount * (oStatement.ClosingAvailableBalanceCreditIndicator ? 1 : -1)));
                                                            oCmdForRdc.Parameters[0].NumericScale = 5;
                                                            oCmdForRdc.Parameters[0].Precision = 19;
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, oStatement.ClosingAvailableBalanceDateTime));
                                                            oCmdForRdc.Parameters.Append(oCmdForRdc.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50, oStatement.StatementLocalAccountId));
                                                            oCmdForRdc.Execute(out oRecordsAffected, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                                oCmdForRdc.Parameters.Delete(i);
                                                        }
                                                    }
                                                    // Runs only when some entry carried "$TRANSCO$",
                                                    // with the final statement id, inside the same
                                                    // transaction before commit.
                                                    if (bIsBTC)
                                                        m_GetBtcInternalCode(iIdStatement, oStatement, ref oCmdForRdc);

                                                    //End transaction
                                                    oConnForRdc.CommitTrans();
                                                    // Cleared after the commit so a later failure does
                                                    // not attempt to roll back an already committed
                                                    // transaction.
                                                    iTrans = 0;

                                                    //Process next file
                                                    if (iCtrlCreated > 0 || iCtrlRejected > 0)
                                                        ofileReport.Write("," );
                                                    // A comma is written before every report item except
                                                    // the very first, whether that earlier item was a
                                                    // creation or a rejection.
                                                    iCtrlCreated++;

                                                    // A null message makes m_GenRpt write a successful
                                                    // statement item.
                                                    m_GenRpt(ofileReport,  oStatement, null);

                                                    // A fresh, truncated spool for the next statement
                                                    // handled by this same inner loop, which does not
                                                    // pass through the creation test at its top again.
                                                    ofileSql = new StreamWriter(strSqlStmtForEntry, false);

                                                    // Resets the statement and running total; the next
                                                    // statement's properties are read into a fresh
                                                    // object.
                                                    oStatement = null;
                                                    dTotalTrxperSt = 0;
                                                    oStatement = new Statement();
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // The path is captured before any skipping moves the
                                            // reader, so the report names where the failure
                                            // happened.
                                            string sPath = reader.Path != null ? reader.Path : "";
                                            //Be careful not to goes to entries and so on (in case of rejeted)
                                            while (reader.Depth > 3)
                                            {
                                                // Depth above 3 means inside an entry or deeper.
                                                // Skip and Read climb back to the statement's own
                                                // properties, so the nested objects are not mistaken
                                                // for statement fields or for the next statement.
                                                reader.Skip();
                                                reader.Read();
                                            }
                                            //On complte si le tout n'est pas passé au dessus
                                            if (!bNewStatement)
                                            {
                                                // If the failure happened before the statement
                                                // ended, its remaining statement-level values are
                                                // still read, so the rejection report carries them.
                                                // Reading stops at the next EndObject.
                                                string strPropName = "";
                                                // Uses the same deferred name-then-value assignment
                                                // as the main statement loop.
                                                while (reader.Read())
                                                {
                                                    if (!String.IsNullOrEmpty(strPropName))
                                                    {
                                                        System.Reflection.PropertyInfo pi = oStatement.GetType().GetProperty(strPropName);
                                                        if (pi != null)
                                                        {
                                                            if (Debug) Console.WriteLine("\t\tStatement -> PropertyName :[" + strPropName + "] Value :[" + reader.Value?.ToString() + "]");
                                                            pi.SetValue(oStatement, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                            strPropName = "";
                                                        }
                                                        else
                                                        {
                                                            if (Debug) Console.WriteLine("\t\t" + strPropName + " does not exist for Statement level.");
                                                        }
                                                    }
                                                    if (reader.TokenType.ToString() == "PropertyName")
                                                        strPropName = reader.Value.ToString();
                                                    if (reader.TokenType.ToString() == "EndObject")
                                                    {
                                                        break;
                                                    }
                                                }
                                            }
                                            // Same comma rule as for created statements, then the
                                            // rejection is counted.
                                            if (iCtrlCreated > 0 || iCtrlRejected > 0)
                                                ofileReport.Write(",");
                                            // The counter is incremented before m_GenRpt, so both
                                            // counts stay consistent with the number of items
                                            // written.
                                            iCtrlRejected++;

                                            // The rejection message combines the captured JSON
                                            // path and the exception message, e.g.
                                            // "[Statement[0].Entry[3].Amount] [Integrity Error]".
                                            m_GenRpt(ofileReport, oStatement, "[" + sPath + "] [" + ex.Message + "]");


                                            oStatement = null;
                                            oStatement = new Statement();

                                            // A transaction is open only if the failure came after
                                            // BeginTrans; a parse error before the statement end
                                            // has nothing to roll back.
                                            if (iTrans != 0)
                                            {
                                                oConnForRdc.RollbackTrans();
                                                iTrans = 0;
                                            }

                                            // All entry buffers and dictionaries are emptied so
                                            // nothing from the rejected statement leaks into the
                                            // next one.
                                            listEntryDetails.Clear();
                                            listEntryCharges.Clear();
                                            listEntryInterest.Clear();
                                            lEntryDetailsCharges.Clear();
                                            lEntryDetailsInterest.Clear();
                                            dictEntryDetailsCharges.Clear();
                                            dictEntryDetailsInterest.Clear();

                                            // Parameters left by a failed command are removed so
                                            // the next statement's positional bindings start from
                                            // an empty collection.
                                            for (int i = oCmdForRdc.Parameters.Count - 1; i >= 0; i--)
                                                oCmdForRdc.Parameters.Delete(i);
                                            // The spool is closed and nulled; the outer loop's
                                            // next statement start reopens it in truncating mode.
                                            if (ofileSql != null)
                                            {
                                                ofileSql.Close();
                                                ofileSql.Dispose();
                                                ofileSql = null;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Root-level values are assigned with the same deferred
                                        // name-then-value pattern; oRoot's error properties are
                                        // read after all files.
                                        if (!String.IsNullOrEmpty(strProp))
                                        {
                                            // Only names that oRoot declares are assigned; other
                                            // root fields stay pending until the next
                                            // PropertyName.
                                            System.Reflection.PropertyInfo pi = oRoot.GetType().GetProperty(strProp);
                                            if (pi != null)
                                            {
                                                if (Debug) Console.WriteLine("\t\troot -> PropertyName :[" + strProp + "] Value :[" + reader.Value?.ToString() + "]");
                                                // Converted with the invariant culture, as at every
                                                // other level.
                                                pi.SetValue(oRoot, Convert.ChangeType(reader.Value, pi.PropertyType, CultureInfo.InvariantCulture));
                                                strProp = "";
                                            }
                                            else
                                            {
                                                if (Debug) Console.WriteLine("\t\t" + strProp + " does not exist for root level.");
                                            }
                                        }
                                        // Records the root-level name whose value arrives on the
                                        // next token.
                                        if (reader.TokenType.ToString() == "PropertyName")
                                            strProp = reader.Value.ToString();
                                    }

                                    // After the Statement array closes nothing more is read from
                                    // this file; root properties placed after the array are
                                    // therefore ignored.
                                    if (string.Compare(reader.Path, "Statement") == 0
                                        && reader.TokenType.ToString() == "EndArray")
                                        break;
                                }
                            }
                        }
                    }
                }
                //Write the end of the Stmt into the report
                ofileReport.Write("]");
                // With no statement created or rejected in any file, a root ErrorCode turns into
                // an exception carrying ErrorMessage and ErrorString, each blank when missing. The
                // outer catch then rethrows it.
                if (iCtrlCreated == 0 && iCtrlRejected == 0)
                {
                    // Without an ErrorCode an empty run is not an error; the report then lists no
                    // statements and zero counts.
                    if (!String.IsNullOrWhiteSpace(oRoot.ErrorCode))
                    {
                        throw new Exception("ErrorMessage [" + (String.IsNullOrWhiteSpace(oRoot.ErrorMessage) ? "" : oRoot.ErrorMessage) + "] ErrorString [" + (String.IsNullOrWhiteSpace(oRoot.ErrorString) ? "" : oRoot.ErrorString) + "]");
                    }
                }

                // Totals are appended inside the root object as quoted strings, giving
                // {"statement_list": [...],"nbrstmtcreated": "2", "nbrstmtrejected": "1", "mode":
                // "1"}.
                ofileReport.Write(",\"nbrstmtcreated\": \"{0}\", \"nbrstmtrejected\": \"{1}\", \"mode\": \"{2}\"",
                    iCtrlCreated, iCtrlRejected, p_hashParams["STMTMODE"]);

                ofileReport.Write("}");
                // Closed only on success; the catch closes it on failure.
                oConnForRdc.Close();

            }
            catch (Exception ex)
            {
                // Reached for failures outside a statement: bad mode, missing files, connection
                // errors, root errors, or exceptions thrown while a rejection was being handled.
                if (Debug) Console.WriteLine("RecordJob error : " + "HResult = [" + ex.HResult + "] ,Message = [" + ex.Message
                                                         + "], StackTrace = [" + ex.StackTrace + "]");
                // Rollback only makes sense on an open connection with an active transaction; the
                // connection is closed either way.
                if (oConnForRdc != null && oConnForRdc.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    if (iTrans != 0)
                        oConnForRdc.RollbackTrans();
                    oConnForRdc.Close();
                }
                // Only the message is carried on; the original type and stack trace are visible
                // only in the Debug output above.
                throw new Exception(ex.Message);
            }
            finally
            {
                // The report writer is closed whether the run succeeded or failed, so everything
                // written so far is flushed to disk.
                if (ofileReport != null)
                {
                    ofileReport.Close();
                    ofileReport.Dispose();
                }
                // Covers a spool writer still open when an exception left the statement loop.
                if (ofileSql != null)
                {
                    ofileSql.Close();
                    ofileSql.Dispose();
                }
                // The spool is kept when Debug is set and deleted otherwise.
                if (!Debug)
                {
                    if (File.Exists(strSqlStmtForEntry))
                        File.Delete(strSqlStmtForEntry);
                }
            }

        }

    }
}

/*
 * Imports a JSON status report into the database and writes a JSON summary of what was imported to
 * a report file. The JSON is read one token at a time with Newtonsoft's JsonTextReader. Scalar
 * values are copied into MessageSts, RemittanceSts, RemittanceNbrSts and RemittanceTrnSts objects
 * by matching each JSON property name to a C# property name through reflection. While each message
 * is parsed, the SQL for its remittances and their child rows is spooled to a temp file. When the
 * message object closes, one ADODB transaction inserts the message, then replays the spooled SQL,
 * putting the generated keys in place of the `$$IDMES$$` and `$$IDRM$$` placeholders. A message
 * that fails is rolled back, reported with its JSON path and error, and the import goes on with
 * the next message.
 */
using System;
using System.IO;
using System.Collections;
using System.Text;
using ADODB;
using Newtonsoft.Json;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using System.Reflection;
using System.Globalization;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Reads the JSON at `STMTOUTFILE` (or, for the PAIN002 format, the numbered files
        /// `STMTOUTFILE.0`, `.1`, …) and writes the summary to `p_strReportFile`. It uses the
        /// parameters `IDJOB`, `STMTMODE`, `STMTFORMAT` and `STMTOUTFILE`, along with the class
        /// members `DsnFi`, `DsnFiType` and `Debug`. Any failure outside the per-message handling
        /// closes the connection and is rethrown as a new Exception that carries only the original
        /// message.
        /// </summary>
        private void m_RunJsonToDatabaseSts(Hashtable p_hashParams, string p_strReportFile)
        {
            Connection objConnection = new Connection();
            Command objCommand = new Command();
            // Used for the recordsets that return generated keys when `DsnFiType` is 1.
            Recordset rstMsg = null;
            // Writer for the JSON summary report. It is closed in the finally block.
            StreamWriter streamrequest = null;
            // Writer for the temp SQL spool file. It is null between messages, and a null value
            // makes the parser open a fresh spool file when the next message starts.
            StreamWriter streamsql = null;
            // Collects the message-level fields of the message being parsed. It is replaced by a
            // new instance after each message, whether that message succeeded or failed.
            MessageSts oMsr = new MessageSts();
            // Collects scalar properties that sit outside the Message array. They are only checked
            // at the end, to detect an error response that contains no messages.
            Root root = new Root();
            // These two lists buffer the status-count and transaction children of the current
            // remittance. They are drained into the spool file when the remittance object ends.
            List<RemittanceNbrSts> listNbrStatus = new List<RemittanceNbrSts>();
            List<RemittanceTrnSts> listTrnStatus = new List<RemittanceTrnSts>();
            // Passed as the `out` argument for the records-affected count of each Execute call.
            // Its value is never read.
            object objNothing = System.Type.Missing;
            // Holds the value returned by BeginTrans. It is non-zero only while a message
            // transaction is open, and both catch blocks check it to decide whether to roll back.
            int IdTrans = 0;
            // The two counters below are message outcomes. Their sum is also the number of report
            // entries written so far, which decides whether a comma separator is needed.
            int MsgCreated = 0;
            int MsgRejected = 0;
            // The index of the next expected `Message[n]` element. It is compared against
            // `reader.Path` to spot the start of each message object.
            int MsgIndex = 0;
            // Set to true once a message's closing EndObject has been reached. The catch block
            // uses it to tell parse failures (the rest of the message still has to be read) apart
            // from database failures (the message has already been consumed).
            bool bRootmessage = false;
            // There is one spool file per job, placed in the system temp folder. It is overwritten
            // for each message.
            string strtempfile = Path.GetTempPath() + p_hashParams["IDJOB"].ToString() + "_request.out";
            try
            {

                // Only modes 0, 1 and 2 are accepted. Any other value aborts before any file or
                // connection is opened.
                if ((int)p_hashParams["STMTMODE"] != 0 && (int)p_hashParams["STMTMODE"] != 1 && (int)p_hashParams["STMTMODE"] != 2)
                    throw new Exception(string.Format("Import mode unknown [{0}]"
                                   , p_hashParams["STMTMODE"]));

                streamrequest = new StreamWriter(p_strReportFile);
                // Uses a client-side cursor. For `DsnFiType` 1, dirty reads are also allowed, and
                // this must be set before Open takes effect.
                objConnection.CursorLocation = CursorLocationEnum.adUseClient;
                if (DsnFiType == 1)
                    objConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted;
                objConnection.Open(DsnFi, "", "", -1);
                objCommand.ActiveConnection = objConnection;
                // Opens the report's JSON object and its `message_list` array. Entries are
                // appended by `m_GenRpt`, and the closing brackets are written after all files are
                // read.
                streamrequest.Write("{\"message_list\": [");

                JsonSerializer serializer = new JsonSerializer();
                List<string> lstfile = new List<string>();
                // For PAIN002 the input is split into numbered files, which are probed in order
                // until the first missing suffix. For example, if `.0` and `.1` exist and `.2`
                // does not, two files are read. If `.0` is missing, no file is read, and the
                // report ends up with an empty list and zero counts.
                if (string.Compare(p_hashParams["STMTFORMAT"].ToString(), "PAIN002") == 0)
                {
                    bool bok = true;
                    int inx = 0;
                    while (bok)
                    {
                        if (File.Exists(p_hashParams["STMTOUTFILE"].ToString() + "." + inx.ToString()))
                            lstfile.Add(p_hashParams["STMTOUTFILE"].ToString() + "." + inx.ToString());
                        else
                            bok = false;
                        inx++;
                    }
                }
                else
                {
                    // Any other format reads the single file. If that file is missing, File.Open
                    // throws and the outer catch handles it.
                    lstfile.Add(p_hashParams["STMTOUTFILE"].ToString());
                }

                foreach (string l_file in lstfile)
                {
                    // Each file's Message array starts again at index 0, so the expected path is
                    // reset per file.
                    MsgIndex = 0;
                    using (var s = File.Open(l_file, FileMode.Open))
                    using (var sr = new StreamReader(s))
                    using (var reader = new JsonTextReader(sr))
                    {
                        // Holds the last root-level property name, waiting for its value token.
                        string strPropertyName = "";
                        while (reader.Read())
                        {
                            // Matches the StartObject of the next message, for example path
                            // `Message[0]` when MsgIndex is 0. Every other token at this level
                            // goes to the root-property handling in the else branch.
                            if (string.Compare(reader.Path, "Message[" + MsgIndex.ToString() + "]") == 0 && reader.TokenType.ToString() == "StartObject")
                            {
                                try
                                {
                                    // Points MsgIndex at the following message. Later messages in
                                    // the same array are picked up by the inner loop below rather
                                    // than by this outer test.
                                    MsgIndex++;

                                    bRootmessage = false;
                                    // Reopens the spool file after an earlier failure closed it.
                                    // The `false` argument truncates any content left over.
                                    if (streamsql == null)
                                        streamsql = new StreamWriter(strtempfile, false);
                                    string strMessagePropertyName = "";
                                    // Reads tokens until the Message array ends. A single pass of
                                    // this loop can process several consecutive messages, because
                                    // each message's EndObject commits it and the loop keeps
                                    // going.
                                    while (reader.Read())
                                    {
                                        // A new message object inside the same array. MsgIndex is
                                        // advanced so that path matching stays in step.
                                        if (string.Compare(reader.Path, "Message[" + MsgIndex.ToString() + "]") == 0 && reader.TokenType.ToString() == "StartObject")
                                        {
                                            MsgIndex++;
                                        }

                                        // The end of the Message array ends this inner loop. The
                                        // outer loop then sees the same condition and stops
                                        // reading the file.
                                        if (string.Compare(reader.Path, "Message") == 0 && reader.TokenType.ToString() == "EndArray")
                                        {
                                            //EndArray Message
                                            break;
                                        }

                                        // Property/value pairing: a PropertyName token stores the
                                        // name, and on the next token the value is assigned if
                                        // MessageSts has a property of that name. If no such
                                        // property exists, the name is kept until the next
                                        // PropertyName replaces it. The remittance array is
                                        // excluded here because it has its own parser.
                                        if (!string.IsNullOrEmpty(strMessagePropertyName) && strMessagePropertyName != "OriginalPaymentInformationAndStatus")
                                        {
                                            PropertyInfo prop = oMsr.GetType().GetProperty(strMessagePropertyName);
                                            if (prop != null)
                                            {
                                                if (Debug)
                                                    Console.WriteLine("\t\tMessage -> PropertyName :[" + strMessagePropertyName + "] Value :[" + reader.Value?.ToString() + "]");
                                                // Converts the raw token value to the property's
                                                // type using the invariant culture, so decimal
                                                // points and dates do not depend on the machine
                                                // locale. A value that cannot be converted throws,
                                                // and the message is rejected.
                                                prop.SetValue(oMsr, Convert.ChangeType(reader.Value, prop.PropertyType, CultureInfo.InvariantCulture), null);
                                                strMessagePropertyName = "";
                                            }
                                            else
                                            {
                                                if (Debug)
                                                    Console.WriteLine("\t\t" + strMessagePropertyName + " does not exist for Notification level.");
                                            }
                                        }

                                        // This runs after the value check above. As a result, the
                                        // name is only applied to the token that follows it.
                                        if (reader.TokenType.ToString() == "PropertyName") strMessagePropertyName = reader.Value.ToString();
                                        // Each element of this array becomes one RemittanceSts.
                                        // Its nested arrays are handled by the two sub-parsers
                                        // below.
                                        if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "OriginalPaymentInformationAndStatus")
                                        {
                                            RemittanceSts oStatement = new RemittanceSts();
                                            string strPropertyNameValue = "";
                                            // Uses the same name/value pairing as the message
                                            // level, but against RemittanceSts. It ends when the
                                            // EndArray after the last remittance object has been
                                            // read.
                                            while (reader.Read())
                                            {
                                                if (!string.IsNullOrEmpty(strPropertyNameValue))
                                                {
                                                    PropertyInfo prop = oStatement.GetType().GetProperty(strPropertyNameValue);
                                                    if (prop != null)
                                                    {
                                                        if (Debug)
                                                            Console.WriteLine("\t\tRemittance -> PropertyName :[" + strPropertyNameValue + "] Value :[" + reader.Value?.ToString() + "]");
                                                        prop.SetValue(oStatement, Convert.ChangeType(reader.Value, prop.PropertyType, CultureInfo.InvariantCulture), null);
                                                        strPropertyNameValue = "";
                                                    }
                                                    else
                                                    {
                                                        if (Debug)
                                                            Console.WriteLine("\t\t" + strPropertyNameValue + " does not exist for Entry level.");
                                                    }
                                                }

                                                // Records the remittance-level property name before
                                                // the array checks below, so an array property's
                                                // name is already stored when its sub-parser starts.
                                                if (reader.TokenType.ToString() == "PropertyName") strPropertyNameValue = reader.Value.ToString();
                                                // Parses the status-count array. Each object's
                                                // fields fill one RemittanceNbrSts, which is queued
                                                // on listNbrStatus when the object closes.
                                                if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "NumberOfTransactionsPerStatus")
                                                {
                                                    
                                                    RemittanceNbrSts oNbrStatus = new RemittanceNbrSts();
                                                    string strReturnFileAdditionalParametersName = "";
                                                    while (reader.Read())
                                                    {
                                                        if (!string.IsNullOrEmpty(strPropertyNameValue))
                                                        {
                                                            PropertyInfo prop = oNbrStatus.GetType().GetProperty(strReturnFileAdditionalParametersName);
                                                            if (prop != null)
                                                            {
                                                                if (Debug)
                                                                    Console.WriteLine("\t\tNumberOfTransactionsPerStatus -> PropertyName :[" + strReturnFileAdditionalParametersName + "] Value :[" + reader.Value?.ToString() + "]");
                                                                prop.SetValue(oNbrStatus, Convert.ChangeType(reader.Value, prop.PropertyType, CultureInfo.InvariantCulture), null);
                                                                strReturnFileAdditionalParametersName = "";
                                                            }
                                                            else
                                                            {
                                                                if (Debug)
                                                                    Console.WriteLine("\t\t" + strReturnFileAdditionalParametersName + " does not exist for Interest level.");
                                                            }
                                                        }
                                                        // Records the property name inside the status-count
                                                        // object for the value token that follows.
                                                        if (reader.TokenType.ToString() == "PropertyName") strReturnFileAdditionalParametersName = reader.Value.ToString();
                                                        // On each closing brace the finished object is
                                                        // queued and a fresh one is started. One extra token
                                                        // is then read to check whether the array has ended.
                                                        if (reader.TokenType.ToString() == "EndObject")
                                                        {
                                                            if (Debug)
                                                                Console.WriteLine("EndObject NumberOfTransactionsPerStatus");

                                                            listNbrStatus.Add(oNbrStatus);
                                                            oNbrStatus = null;
                                                            oNbrStatus = new RemittanceNbrSts();
                                                            // This read consumes the token after the object:
                                                            // either the next StartObject or the array's
                                                            // EndArray.
                                                            reader.Read();

                                                            if (reader.TokenType.ToString() == "EndArray")
                                                            {
                                                                //EndArray NumberOfTransactionsPerStatus
                                                                break;
                                                            }
                                                        }
                                                    }
                                                }


                                                // Parses the transaction array in the same way,
                                                // queuing each closed object on listTrnStatus. This
                                                // check also sees the token left behind by the
                                                // status-count parser, which at that point is an
                                                // EndArray and not a property name.
                                                if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "TransactionInformationAndStatus")
                                                {
                                                    //"TransactionInformationAndStatus": [{
                                                    RemittanceTrnSts oTrnStatus = new RemittanceTrnSts();
                                                    string strChargesName = "";
                                                    while (reader.Read())
                                                    {
                                                        if (!string.IsNullOrEmpty(strPropertyNameValue))
                                                        {
                                                            PropertyInfo prop = oTrnStatus.GetType().GetProperty(strChargesName);
                                                            if (prop != null)
                                                            {
                                                                if (Debug)
                                                                    Console.WriteLine("\t\tTransactionInformationAndStatus -> PropertyName :[" + strChargesName + "] Value :[" + reader.Value?.ToString() + "]");
                                                                prop.SetValue(oTrnStatus, Convert.ChangeType(reader.Value, prop.PropertyType, CultureInfo.InvariantCulture), null);
                                                                strChargesName = "";
                                                            }
                                                            else
                                                            {
                                                                if (Debug)
                                                                    Console.WriteLine("\t\t" + strChargesName + " does not exist for Charges level.");
                                                            }
                                                        }

                                                        // Records the property name inside the transaction
                                                        // object for the value token that follows.
                                                        if (reader.TokenType.ToString() == "PropertyName") strChargesName = reader.Value.ToString();
                                                        // The object is complete, so it is queued and a new
                                                        // one is started. As with the status counts, the
                                                        // next token is read to detect the end of the array.
                                                        if (reader.TokenType.ToString() == "EndObject")
                                                        {
                                                            if (Debug)
                                                                Console.WriteLine("EndObject TransactionInformationAndStatus");

                                                            listTrnStatus.Add(oTrnStatus);
                                                            oTrnStatus = null;
                                                            oTrnStatus = new RemittanceTrnSts();
                                                            reader.Read();

                                                            if (reader.TokenType.ToString() == "EndArray")
                                                            {
                                                                //EndArray TransactionInformationAndStatus
                                                                break;
                                                            }
                                                        }
                                                    }
                                                }

                                                // An EndObject at this point closes the current
                                                // remittance. Its SQL and its children's SQL are
                                                // written to the spool file in a fixed order
                                                // (remittance first, then status counts, then
                                                // transactions). The replay depends on that order to
                                                // attach the correct IDRM to each child row.
                                                if (reader.TokenType.ToString() == "EndObject")
                                                {
                                                    // Counts the remittances written for this message.
                                                    oMsr.MsgNbrEntry = oMsr.MsgNbrEntry + 1;

                                                    if (Debug)
                                                        Console.WriteLine("EndObject OriginalPaymentInformationAndStatus");

                                                    streamsql.Write(m_GetSqlForRemittanceSts(oStatement));
                                                    foreach (RemittanceNbrSts remanbr in listNbrStatus)
                                                    {
                                                        streamsql.Write(m_GetSqlForRemittanceNbrSts(remanbr));
                                                    }

                                                    // The lists are cleared after each remittance so
                                                    // that the next one's children are not written
                                                    // twice.
                                                    listNbrStatus.Clear();

                                                    foreach (RemittanceTrnSts rematrn in listTrnStatus)
                                                    {
                                                        streamsql.Write(m_GetSqlForRemittanceTrnSts(rematrn));
                                                    }

                                                    listTrnStatus.Clear();

                                                    oStatement = null;
                                                    oStatement = new RemittanceSts();
                                                    // Looks at the token after the remittance object. An
                                                    // EndArray means the last remittance has been read,
                                                    // so the remittance loop stops.
                                                    reader.Read();
                                                    if (reader.TokenType.ToString() == "EndArray")
                                                    {
                                                        //EndArray OriginalPaymentInformationAndStatus
                                                        break;
                                                    }
                                                }
                                            }
                                        }

                                        // The message object has closed, so its data goes to the
                                        // database. The spool file is closed first so that its
                                        // buffered SQL is flushed to disk and can be read back.
                                        if (reader.TokenType.ToString() == "EndObject")
                                        {
                                            //EndObject Message
                                            bRootmessage = true;
                                            // Will receive the generated key of the inserted
                                            // message row. That key replaces `$$IDMES$$` in each
                                            // spooled remittance insert.
                                            int idmes = 0;
                                            if (Debug)
                                                Console.WriteLine("EndObject Message");

                                            if (streamsql != null)
                                            {
                                                streamsql.Close();
                                                streamsql.Dispose();
                                                streamsql = null;
                                            }

                                            // Every database write for this message, including the
                                            // message row and all spooled rows, happens inside
                                            // this transaction. Any exception before the commit is
                                            // caught by the per-message catch, which rolls it
                                            // back.
                                            IdTrans = objConnection.BeginTrans();

                                            // These calls run on the shared command inside the
                                            // transaction, before the BIC checks below.
                                            m_ErrorMsg(ref objCommand, oMsr);
                                           m_ManageReferentialSts(oMsr.MessageBIC, ref objCommand);

                                            // The message BIC must be non-blank and exactly 8 or
                                            // 11 characters long. Otherwise the message is
                                            // rejected and the transaction is rolled back.
                                            if (string.IsNullOrWhiteSpace(oMsr.MessageBIC))
                                                throw new Exception("BIC bank empty");
                                            if (oMsr.MessageBIC.Length != 11 && oMsr.MessageBIC.Length != 8)
                                                throw new Exception("BIC bank inccorect");

                                            // For `DsnFiType` 1 the insert returns a recordset
                                            // with an IDMES column. Otherwise IDMES comes back
                                            // through an output parameter that is appended to the
                                            // command after the SQL text has been built.
                                            if (DsnFiType == 1)
                                            {
                                                objCommand.CommandText = m_GetSqlForMsg(oMsr, ref objCommand, p_hashParams["STMTFORMAT"].ToString());
                                                rstMsg = objCommand.Execute(out objNothing);
                                                idmes = (int)rstMsg["IDMES"];
                                            }
                                            else
                                            {
                                                objCommand.CommandText = m_GetSqlForMsg(oMsr, ref objCommand, p_hashParams["STMTFORMAT"].ToString());
                                                objCommand.Parameters.Append(objCommand.CreateParameter("IDMES", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamOutput, 0, System.Type.Missing));
                                                objCommand.Execute(out objNothing, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                idmes = (int)objCommand.Parameters["IDMES"].Value;
                                            }

                                            // Removes every parameter, deleting from the end,
                                            // before the command is reused for the spooled
                                            // statements. Without this, a leftover IDMES output
                                            // parameter would be attached to the next statement.
                                            for (int idx = objCommand.Parameters.Count - 1; idx >= 0; idx--)
                                                objCommand.Parameters.Delete(idx);

                                            //now execute sql file
                                            using (StreamReader sqlfile = new StreamReader(strtempfile))
                                            {
                                                // The key of the most recently inserted remittance.
                                                // It replaces `$$IDRM$$` in the child statements
                                                // that follow that remittance's line.
                                                int idrm = 0;
                                                // Child statements are batched per remittance and
                                                // per kind, then executed as one `BEGIN … END;`
                                                // block. The replay reads one statement per line, so
                                                // each spooled statement must fit on a single line.
                                                StringBuilder bufReleaseNbr = new StringBuilder(2048);
                                                StringBuilder bufreleaseTrn = new StringBuilder(2048);
                                                while (!sqlfile.EndOfStream)
                                                {
                                                    string line = sqlfile.ReadLine();
                                                    // A remittance insert marks a boundary. The buffered
                                                    // children of the previous remittance are flushed
                                                    // first, because they already carry that
                                                    // remittance's key. The new remittance is then
                                                    // inserted to obtain its own key.
                                                    if (line.StartsWith("INSERT INTO DTSACCTSTATUS_REMITTANCE "))
                                                    {
                                                        // Sends the buffered status-count statements as a
                                                        // single anonymous block, then empties the buffer.
                                                        if(bufReleaseNbr.Length>0)
                                                        {
                                                            objCommand.CommandText = "BEGIN\r\n" + bufReleaseNbr.ToString() + "\r\nEND;";
                                                            objCommand.Execute(out objNothing, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            bufReleaseNbr.Clear();
                                                        }

                                                        if(bufreleaseTrn.Length>0)
                                                        {
                                                            objCommand.CommandText = "BEGIN\r\n" + bufreleaseTrn.ToString() + "\r\nEND;";
                                                            objCommand.Execute(out objNothing, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            bufreleaseTrn.Clear();
                                                        }
                                                        // The remittance key is obtained the same way as the
                                                        // message key: from a recordset for `DsnFiType` 1,
                                                        // otherwise from an IDRM output parameter.
                                                        if (DsnFiType == 1)
                                                        {
                                                            objCommand.CommandText = line.Replace("$$IDMES$$", idmes.ToString());
                                                            rstMsg = objCommand.Execute(out objNothing);
                                                            idrm = (int)rstMsg["IDRM"];
                                                            rstMsg.Close();
                                                            rstMsg = null;
                                                        }
                                                        else
                                                        {
                                                            objCommand.CommandText = line.Replace("$$IDMES$$", idmes.ToString());
                                                            objCommand.Parameters.Append(objCommand.CreateParameter("IDRM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamOutput, 0, System.Type.Missing));
                                                            objCommand.Execute(out objNothing, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                            idrm = (int)objCommand.Parameters["IDRM"].Value;
                                                        }

                                                        // Clears the IDRM output parameter so that the next
                                                        // remittance insert can append its own.
                                                        for (int idx = objCommand.Parameters.Count - 1; idx >= 0; idx--)
                                                            objCommand.Parameters.Delete(idx);
                                                    }
                                                    else
                                                    {
                                                        // A child line is routed by the table name it
                                                        // contains and gets a `;` terminator for the block.
                                                        // A line that matches neither table is neither
                                                        // buffered nor executed.
                                                        if(line.Contains("DTSACCTSTATUS_REM_NBSTATUS"))
                                                        {
                                                            bufReleaseNbr.Append(line.Replace("$$IDRM$$", idrm.ToString()));
                                                            bufReleaseNbr.Append(";");
                                                        }
                                                        else if(line.Contains("DTSACCTSTATUS_TRANSACTIONS"))
                                                        {
                                                            bufreleaseTrn.Append(line.Replace("$$IDRM$$", idrm.ToString()));
                                                            bufreleaseTrn.Append(";");
                                                        }
                                                        // After the last line, the children of the final
                                                        // remittance are flushed. There is no later
                                                        // remittance insert to trigger that flush.
                                                        if (sqlfile.EndOfStream)
                                                        {
                                                            if (bufReleaseNbr.Length > 0)
                                                            {
                                                                objCommand.CommandText = "BEGIN\r\n" + bufReleaseNbr.ToString() + "\r\nEND;";
                                                                objCommand.Execute(out objNothing, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                bufReleaseNbr.Clear();
                                                            }

                                                            if (bufreleaseTrn.Length > 0)
                                                            {
                                                                objCommand.CommandText = "BEGIN\r\n" + bufreleaseTrn.ToString() + "\r\nEND;";
                                                                objCommand.Execute(out objNothing, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                                bufreleaseTrn.Clear();
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                            // Everything for the message has been stored.
                                            // Resetting IdTrans stops a later failure from trying
                                            // to roll back a transaction that is already
                                            // committed.
                                            objConnection.CommitTrans();
                                            IdTrans = 0;

                                            // Writes a comma before every report entry except the
                                            // first.
                                            if (MsgCreated > 0 || MsgRejected > 0)
                                                streamrequest.Write(",");

                                            MsgCreated++;

                                            // Writes the report entry for the stored message. The
                                            // null argument means there is no error text.
                                            m_GenRpt(streamrequest, oMsr, null);
                                            // Starts an empty spool file for the next message and
                                            // a fresh MessageSts to collect its fields.
                                            streamsql = new StreamWriter(strtempfile, false);
                                            oMsr = null;
                                            oMsr = new MessageSts();
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    // Captures where parsing stood when the failure occurred, so
                                    // the report can show the JSON path next to the error.
                                    string strPath = (null != reader.Path ? reader.Path : "");
                                    //skip to end of message
                                    while (reader.Depth > 3)
                                    {
                                        reader.Skip();
                                        reader.Read();
                                    }
                                    // If the failure happened before the message's closing brace,
                                    // the remaining message-level scalars are still read into
                                    // oMsr, up to its EndObject. This lets the rejection entry
                                    // carry those fields.
                                    if (!bRootmessage)
                                    {
                                        string strMessagePropertyName = "";
                                        // Uses the same name/value pairing as the main message
                                        // parser, but without handling remittances. It stops at
                                        // the first EndObject.
                                        while (reader.Read())
                                        {
                                            if (!string.IsNullOrEmpty(strMessagePropertyName))
                                            {
                                                PropertyInfo prop = oMsr.GetType().GetProperty(strMessagePropertyName);
                                                if (prop != null)
                                                {
                                                    if (Debug)
                                                        Console.WriteLine("\t\tMessage -> PropertyName :[" + strMessagePropertyName + "] Value :[" + reader.Value?.ToString() + "]");
                                                    prop.SetValue(oMsr, Convert.ChangeType(reader.Value, prop.PropertyType, CultureInfo.InvariantCulture), null);
                                                    strMessagePropertyName = "";
                                                }
                                                else
                                                {
                                                    if (Debug)
                                                        Console.WriteLine("\t\t" + strMessagePropertyName + " does not exist for Notification level.");
                                                }
                                            }

                                            if (reader.TokenType.ToString() == "PropertyName") strMessagePropertyName = reader.Value.ToString();
                                            if (reader.TokenType.ToString() == "EndObject")
                                            {
                                                //EndObject Message
                                                break;
                                            }
                                        }
                                    }

                                    // Adds the separator and counts the rejection. The report
                                    // entry carries the path and the exception message.
                                    if (MsgCreated > 0 || MsgRejected > 0)
                                        streamrequest.Write(",");

                                    MsgRejected++;

                                    m_GenRpt(streamrequest, oMsr, "[" + strPath + "] [" + e.Message + "]");
                                    oMsr = null;
                                    oMsr = new MessageSts();

                                    // Undoes any database writes for this message. IdTrans is
                                    // non-zero only if the failure came after BeginTrans and
                                    // before the commit.
                                    if (IdTrans != 0)
                                    {
                                        objConnection.RollbackTrans();
                                        IdTrans = 0;
                                    }

                                    // Clears output parameters left by a failed insert so that the
                                    // next message starts with an empty command.
                                    for (int idx = objCommand.Parameters.Count - 1; idx >= 0; idx--)
                                        objCommand.Parameters.Delete(idx);

                                    // Closes and drops the spool writer. The next message then
                                    // reopens the spool file, truncating it, so this message's
                                    // partial SQL is discarded.
                                    if (streamsql != null)
                                    {
                                        streamsql.Close();
                                        streamsql.Dispose();
                                        streamsql = null;
                                    }
                                }
                            }
                            else
                            {
                                // Handles tokens outside the messages. Root-level scalar
                                // properties are collected into `root` using the same name/value
                                // pairing.
                                if (!string.IsNullOrEmpty(strPropertyName))
                                {
                                    PropertyInfo prop = root.GetType().GetProperty(strPropertyName);
                                    if (prop != null)
                                    {
                                        if (Debug)
                                            Console.WriteLine("\t\root -> PropertyName :[" + strPropertyName + "] Value :[" + reader.Value?.ToString() + "]");
                                        prop.SetValue(root, Convert.ChangeType(reader.Value, prop.PropertyType, CultureInfo.InvariantCulture), null);
                                        strPropertyName = "";
                                    }
                                    else
                                    {
                                        if (Debug)
                                            Console.WriteLine("\t\t" + strPropertyName + " does not exist for root level.");
                                    }
                                }
                                // Stores the root-level property name for the value token that
                                // follows.
                                if (reader.TokenType.ToString() == "PropertyName") strPropertyName = reader.Value.ToString();
                            }

                            // Stops reading this file once its Message array has ended, so
                            // anything after it is ignored.
                            if (string.Compare(reader.Path, "Message") == 0 && reader.TokenType.ToString() == "EndArray")
                            {
                                //EndArray Message
                                break;
                            }
                        }

                    }
                }
                // Closes `message_list` after all files have been read.
                streamrequest.Write("]");
                // If not a single message was found, but a root-level ErrorCode is present, the
                // input is treated as an error response. Its ErrorMessage and ErrorString are
                // raised as the job's failure.
                if (MsgCreated == 0 && MsgRejected == 0)
                {
                    if (!string.IsNullOrWhiteSpace(root.ErrorCode))
                    {
                        throw new Exception("ErrorMessage [" + (string.IsNullOrWhiteSpace(root.ErrorMessage) ? "" : root.ErrorMessage) + "] ErrorString [" + (string.IsNullOrWhiteSpace(root.ErrorString) ? "" : root.ErrorString) + "]"); 
                    }
                }
                // Appends the created and rejected counts and the import mode as string values,
                // then closes the report object.
                streamrequest.Write(",\"nbrmessagecreated\": \"{0}\", \"nbrmessagerejected\": \"{1}\", \"mode\": \"{2}\"", MsgCreated, MsgRejected, p_hashParams["STMTMODE"]);
                streamrequest.Write("}");
                objConnection.Close();
            }
            catch (Exception e)
            {
                if (Debug)
                    Console.WriteLine("RecordJob error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");


                // On any failure outside the per-message handling, an open transaction is rolled
                // back and the connection closed before the error is raised again.
                if (objConnection != null && objConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    if (IdTrans != 0)
                        objConnection.RollbackTrans();
                    objConnection.Close();
                }
                // Only the message text is kept in the new exception.
                throw new Exception(e.Message);
            }
            finally
            {
                // Both writers are closed whether or not the import succeeded.
                if (streamrequest != null)
                {
                    streamrequest.Close();
                    streamrequest.Dispose();
                }

                if (streamsql != null)
                {
                    streamsql.Close();
                    streamsql.Dispose();
                }

                // The spool file is deleted unless Debug is set. In Debug mode it is left in the
                // temp folder.
                if (!Debug)
                {
                    if (File.Exists(strtempfile))
                        File.Delete(strtempfile);
                }
            }
        }
    }
}

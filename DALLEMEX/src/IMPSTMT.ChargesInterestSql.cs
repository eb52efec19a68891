/*
 * Turns parsed statement objects into two kinds of text: one-line JSON status records written to a
 * report stream, and SQL INSERT statements built as strings. The three m_GenRpt overloads write
 * one JSON object each for a message, a report or a notification, marking it created or rejected.
 * Each m_GetSqlFor builder walks the public properties of its object by reflection. It maps each
 * property name to a column through a matching m_FormatSql…ColName formatter, which renames known
 * long names and cuts the rest to 29 or 30 characters. Values are rendered by type. The parent key
 * is left as a token or SQL expression, so each statement is a CRLF-terminated fragment of a
 * larger script.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security;
using System.Text;
using System.Web;

namespace DALLEMEX
{
    //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019 - CREATION AND RECEPTION BSTM 
    /// <summary>
    /// Business role for parsing input file containg CAMT.052 messages and uploading them to the DTSMSGSTMT CAMT.052 tables
    /// The file can contain the following reports :
    ///  -	< Rpt > : <Report> balance report message
    ///  -	< Rpt_NoBal > : mesage <Report> without balance (optional)
    ///  -	< Ntfctn > : <Notification> balance report message
    ///  -	< Ntfctn_NoBal > : mesage <Notification> without balance (optional)
    /// </summary>       
    public partial class IMPSTMT
    {    
        //Message Interne :13675_CF - 14/06/2024 - Generate report
        private void m_GenRpt(System.IO.StreamWriter p_streamReport, MessageSts p_oMsg, string p_strErrMess = null)
        {
            // Builds one JSON object for the message and writes it to p_streamReport. No comma or
            // line break follows the closing brace, so anything that separates successive records
            // is not written by this method.
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);

            l_strbSql.Append("{");
            l_strbSql.Append("\"messageid\":\"");
            // The message id, BIC and entry count are put between quotes as they are; only the
            // error text below goes through an encoder. The count therefore appears as a quoted
            // string, for example "nbrentry":"12".
            l_strbSql.Append(p_oMsg.MessageIdentification);
            l_strbSql.Append("\", ");
            l_strbSql.Append("\"bicbank\":\"");
            l_strbSql.Append(p_oMsg.MessageBIC);
            l_strbSql.Append("\",");
            l_strbSql.Append("\"nbrentry\":\"");
            l_strbSql.Append(p_oMsg.MsgNbrEntry);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"creadate\":\"");
            // The invariant format keeps the timestamp the same on every machine culture: a
            // four-digit year, two-digit month and day, then 24-hour time with seconds, separated
            // by a single space.
            l_strbSql.Append(p_oMsg.CreationDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo));
            l_strbSql.Append("\",");

            // Only a null p_strErrMess means success. Any non-null text, even an empty string,
            // switches the record to the rejected form with an "error" field.
            if (p_strErrMess == null)
            {
                l_strbSql.Append("\"status\":\"created\"");
            }
            else
            {
                // The verbatim string carries a line break and indentation between the "status"
                // and "error" pairs; JSON allows whitespace there, so the object still parses.
                // JavaScriptStringEncode escapes quotes, backslashes and control characters in the
                // message, so an error text cannot close the string literal early.
                l_strbSql.AppendFormat(@"""status"":""rejected"",
                                      ""error"":""{0}""", HttpUtility.JavaScriptStringEncode(p_strErrMess));
            }

            l_strbSql.Append("}");

            // The whole object is written in one call, after it is complete. A failure while
            // reading the message properties above therefore leaves nothing partial in the stream.
            p_streamReport.Write(l_strbSql.ToString());
        }
        //Report
        private void m_GenRpt(System.IO.StreamWriter p_streamReport, Report p_oRpt, string p_strErrMess = null)
        {
            // Report record: same layout and status rule as the message record, but keyed by
            // account data (IBAN, report id, BIC, owner, currency) before the entry count and
            // creation time.
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);

            l_strbSql.Append("{");
            l_strbSql.Append("\"ibanaccountid\":\"");
            l_strbSql.Append(p_oRpt.IBANAccountId);
            // This separator is a comma plus a space, while the others have no space; JSON readers
            // accept both.
            l_strbSql.Append("\", ");
            l_strbSql.Append("\"reportid\":\"");
            l_strbSql.Append(p_oRpt.ReportId);
            l_strbSql.Append("\",");
            l_strbSql.Append("\"bicbank\":\"");
            l_strbSql.Append(p_oRpt.ReportBICAccount);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"cptecompany\":\"");
            l_strbSql.Append(p_oRpt.ReportAccountOwner);
            l_strbSql.Append("\",");
            l_strbSql.Append("\"cptecurrency\":\"");
            l_strbSql.Append(p_oRpt.AccountCurrency);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"nbrentry\":\"");
            // ReportNbrEntry is written inside quotes like every other field, so a consumer reads
            // it as text, for example "nbrentry":"3".
            l_strbSql.Append(p_oRpt.ReportNbrEntry);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"creadate\":\"");
            l_strbSql.Append(p_oRpt.CreationDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo));
            l_strbSql.Append("\",");

            if (p_strErrMess == null)
            {
                l_strbSql.Append("\"status\":\"created\"");
            }
            else
            {
                // Example: an error text containing He said "no" is written as "error":"He said
                // \"no\"", so the surrounding quotes stay balanced.
                l_strbSql.AppendFormat(@"""status"":""rejected"",
                                      ""error"":""{0}""", HttpUtility.JavaScriptStringEncode(p_strErrMess));
            }

            l_strbSql.Append("}");

            p_streamReport.Write(l_strbSql.ToString());
        }
        //Notification
        private void m_GenRpt(System.IO.StreamWriter p_streamReport, Notification p_oNtf, string p_strErrMess = null)
        {
            // Notification record: identical to the report record except that it uses the "ntfid"
            // key in place of "reportid" and reads the Ntf-prefixed BIC, owner and count
            // properties. That key is what distinguishes the two kinds of record in the stream.
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);

            l_strbSql.Append("{");
            l_strbSql.Append("\"ibanaccountid\":\"");
            l_strbSql.Append(p_oNtf.IBANAccountId);
            l_strbSql.Append("\", ");
            l_strbSql.Append("\"ntfid\":\"");
            l_strbSql.Append(p_oNtf.NotificationId);
            l_strbSql.Append("\",");
            l_strbSql.Append("\"bicbank\":\"");
            l_strbSql.Append(p_oNtf.NtfBICAccount);
            l_strbSql.Append("\",");
            l_strbSql.Append("\"cptecompany\":\"");
            l_strbSql.Append(p_oNtf.NtfAccountOwner);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"cptecurrency\":\"");
            l_strbSql.Append(p_oNtf.AccountCurrency);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"nbrentry\":\"");
            l_strbSql.Append(p_oNtf.NtfNbrEntry);
            l_strbSql.Append("\",");

            l_strbSql.Append("\"creadate\":\"");
            // Same invariant timestamp rule as the other two records, so message, report and
            // notification lines sort and compare the same way.
            l_strbSql.Append(p_oNtf.CreationDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo));
            l_strbSql.Append("\",");

            if (p_strErrMess == null)
            {
                l_strbSql.Append("\"status\":\"created\"");
            }
            else
            {
                // The rejected form is shared by all three overloads, so every failing object
                // produces "status":"rejected" followed by its encoded "error".
                l_strbSql.AppendFormat(@"""status"":""rejected"",
                                      ""error"":""{0}""", HttpUtility.JavaScriptStringEncode(p_strErrMess));
            }

            l_strbSql.Append("}");

            p_streamReport.Write(l_strbSql.ToString());
        }
        //INTERNE ENCYCLE2_PHASE5 : 16-06-2023
        //13113_492  - BSTM/BSTR : Change of the format of column lists in XWFI_CFG.CFG_SQLCOLUMNS to conform to new format, to prevent having columns cut off - 12/01/2024
        //12462_257 - BSTM/BSTR : Change of the format of column lists in XWFI_CFG.CFG_SQLCOLUMNS to conform to new format, to prevent having columns cut off - 12/01/2024
        private string m_FormatSqlEntryDetailsRptColName(string p_strColName)
        {
            // Uppercases the property name, then either swaps a known long name for a fixed short
            // one or cuts it to 30 characters. Every returned name is therefore at most 30
            // characters long.
            string l_strRes = p_strColName.ToUpper();
            // The explicit renames run instead of truncation, not before it.
            // STRUCTUREDREMITTANCEINFORMATIONCODE (35 characters) and …REF would both be cut to
            // STRUCTUREDREMITTANCEINFORMATIO, so the two columns would collide without these
            // branches.
            if (string.Compare(l_strRes, "STRUCTUREDREMITTANCEINFORMATIONCODE") == 0)
            {
                l_strRes = "STRUCTUREDREMITTANCEINFOCODE";
            }
            //INTERNE EPIC 13171- IT24 : USER STORY 13236 _ 14/05/2024
            else if (string.Compare(l_strRes, "STRUCTUREDREMITTANCEINFORMATIONREF") == 0)
            {
                l_strRes = "STRUCTUREDREMITTANCEINFOREF";
            }
            //INTERNE BUG 14259 
            else if (string.Compare(p_strColName, "BTCInternalCode") == 0)
            {
                l_strRes = "BTCINTERNE";
            }
            else
            {
                // Example: a 33-character uppercased name keeps characters 0 to 29. Names of 30
                // characters or fewer pass unchanged. Two long names sharing their first 30
                // characters end up with the same column name.
                if (l_strRes.Length > 30) { l_strRes = l_strRes.Substring(0, 30); }
            }
            return l_strRes;
        }
        //INTERNE ENCYCLE2_PHASE5 : 16-06-2023
        //13113_492  - BSTM/BSTR : Change of the format of column lists in XWFI_CFG.CFG_SQLCOLUMNS to conform to new format, to prevent having columns cut off - 12/01/2024
        //12462_257 - BSTM/BSTR : Change of the format of column lists in XWFI_CFG.CFG_SQLCOLUMNS to conform to new format, to prevent having columns cut off - 12/01/2024
        private string m_FormatSqlEntryDetailsNtfColName(string p_strColName)
        {
            // Notification counterpart of the details formatter above: the same renames, the same
            // 30-character cut and the same case-sensitive BTCInternalCode test, plus one extra
            // rename.
            string l_strRes = p_strColName.ToUpper();
            if (string.Compare(l_strRes, "STRUCTUREDREMITTANCEINFORMATIONCODE") == 0)
            {
                l_strRes = "STRUCTUREDREMITTANCEINFOCODE";
            }
            //INTERNE EPIC 13171- IT24 : USER STORY 13236 _ 14/05/2024
            else if (string.Compare(l_strRes, "STRUCTUREDREMITTANCEINFORMATIONREF") == 0)
            {
                l_strRes = "STRUCTUREDREMITTANCEINFOREF";
            }
            else if (string.Compare(l_strRes, "RETURNINFORMATIONTRANSACTIONINITIALDATE") == 0)
            {
                l_strRes = "RETURNINFORMATIONTRANSINITDATE";
            }
            //INTERNE BUG 14259 
            else if (string.Compare(p_strColName, "BTCInternalCode") == 0)
            {
                l_strRes = "BTCINTERNE";
            }
            else
            {
                if (l_strRes.Length > 30) { l_strRes = l_strRes.Substring(0, 30); }
            }
            return l_strRes;
        }
        private string m_FormatSqlEntryChargesRptColName(string p_strColName)
        {
            string l_strRes = p_strColName.ToUpper();
            // Matching uses the uppercased name, so ChargesAmount, chargesAmount and CHARGESAMOUNT
            // all map to AMOUNT.
            if (string.Compare(l_strRes, "TOTALCHARGESANDTAXAMOUNT") == 0)
            {
                l_strRes = "TOTALCHGANDTAXAMOUNT";
            }
            else if (string.Compare(l_strRes, "TOTALCHARGESANDTAXCURRENCY") == 0)
            {
                l_strRes = "TOTALCHGANDTAXCURRENCY";
            }
            else if (string.Compare(l_strRes, "CHARGESTYPE") == 0)
            {
                l_strRes = "TYPE";
            }
            else if (string.Compare(l_strRes, "CHARGESAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "CHARGESCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                // The table column is CREDITINDICATOR rather than the property name. The charges
                // and interest formatters here apply this same rename.
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "CHARGESRATE") == 0)
            {
                l_strRes = "RATE";
            }
            else if (string.Compare(l_strRes, "CHARGESBEARER") == 0)
            {
                l_strRes = "BEARER";
            }
            else
            {
                // Example: a 32-character name keeps its first 29 characters. The renamed fields
                // above skip this cut entirely.
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        //INTERNE ENCYCLE2_PHASE5 : 16-06-2023
        //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
        private string m_FormatSqlEntryChargesNtfColName(string p_strColName)
        {
            // Same mapping as the report-side charges formatter. Notification and report charge
            // inserts therefore use identical column names and differ only in their target table.
            string l_strRes = p_strColName.ToUpper();
            if (string.Compare(l_strRes, "TOTALCHARGESANDTAXAMOUNT") == 0)
            {
                l_strRes = "TOTALCHGANDTAXAMOUNT";
            }
            else if (string.Compare(l_strRes, "TOTALCHARGESANDTAXCURRENCY") == 0)
            {
                l_strRes = "TOTALCHGANDTAXCURRENCY";
            }
            else if (string.Compare(l_strRes, "CHARGESTYPE") == 0)
            {
                l_strRes = "TYPE";
            }
            else if (string.Compare(l_strRes, "CHARGESAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "CHARGESCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "CHARGESRATE") == 0)
            {
                l_strRes = "RATE";
            }
            else if (string.Compare(l_strRes, "CHARGESBEARER") == 0)
            {
                l_strRes = "BEARER";
            }
            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        private string m_FormatSqlEntryInterestRptColName(string p_strColName)
        {
            string l_strRes = p_strColName.ToUpper();
            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            //Limit column names to 29 characters
            if (string.Compare(l_strRes, "INTERESTAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "INTERESTCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "INTERESTTYPE") == 0)
            {
                l_strRes = "TYPE";
            }
            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        private string m_FormatSqlRemittanceTrnStsColName(string p_strColName)
        {
            string l_strRes = p_strColName.ToUpper();
            // ORIGINALTRANSACTIONREQEXECUTIONDATE is 35 characters. A plain cut would drop the end
            // of DATE, so the fixed name ORIGINALTRNREQEXECUTIONDATE keeps it.
            if (string.Compare(l_strRes, "ORIGINALTRANSACTIONREQEXECUTIONDATE") == 0)
            {
                l_strRes = "ORIGINALTRNREQEXECUTIONDATE";
            }
            else if (string.Compare(l_strRes, "ORIGINALTRANSACTIONEQUIVALENTAMOUNTCURRENCY") == 0)
            {
                l_strRes = "ORIGINALTRNEQUIVALENTAMOUNTCUR";
            }

            else
            {
                if (l_strRes.Length > 30) { l_strRes = l_strRes.Substring(0, 30); }
            }
            return l_strRes;
        }

        //INTERNE ENCYCLE2_PHASE5 : 16-06-2023
        //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
        private string m_FormatSqlEntryInterestNtfColName(string p_strColName)
        {
            // Notification interest names follow exactly the report-side interest rules, so both
            // interest tables share column names.
            string l_strRes = p_strColName.ToUpper();
            //Limit column names to 29 characters
            if (string.Compare(l_strRes, "INTERESTAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "INTERESTCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "INTERESTTYPE") == 0)
            {
                l_strRes = "TYPE";
            }
            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        private string m_FormatSqlEntryDetailsChargesRptColName(string p_strColName)
        {
            string l_strRes = p_strColName.ToUpper();
            if (string.Compare(l_strRes, "TOTALCHARGESANDTAXAMOUNT") == 0)
            {
                l_strRes = "TOTALCHGANDTAXAMOUNT";
            }
            else if (string.Compare(l_strRes, "TOTALCHARGESANDTAXCURRENCY") == 0)
            {
                l_strRes = "TOTALCHGANDTAXCURRENCY";
            }
            else if (string.Compare(l_strRes, "CHARGESTYPE") == 0)
            {
                l_strRes = "TYPE";
            }
            else if (string.Compare(l_strRes, "CHARGESAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "CHARGESCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "CHARGESRATE") == 0)
            {
                l_strRes = "RATE";
            }
            else if (string.Compare(l_strRes, "CHARGESBEARER") == 0)
            {
                l_strRes = "BEARER";
            }
            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        //INTERNE ENCYCLE2_PHASE5 : 16-06-2023
        //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
        private string m_FormatSqlEntryDetailsChargesNtfColName(string p_strColName)
        {
            // Notification side of the entry-detail charges formatter. Its output names the
            // columns of DTSACCTNTF_ED_CHRGS in the last builder of this class.
            string l_strRes = p_strColName.ToUpper();
            if (string.Compare(l_strRes, "TOTALCHARGESANDTAXAMOUNT") == 0)
            {
                l_strRes = "TOTALCHGANDTAXAMOUNT";
            }
            else if (string.Compare(l_strRes, "TOTALCHARGESANDTAXCURRENCY") == 0)
            {
                l_strRes = "TOTALCHGANDTAXCURRENCY";
            }
            else if (string.Compare(l_strRes, "CHARGESTYPE") == 0)
            {
                l_strRes = "TYPE";
            }
            else if (string.Compare(l_strRes, "CHARGESAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "CHARGESCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "CHARGESRATE") == 0)
            {
                l_strRes = "RATE";
            }
            else if (string.Compare(l_strRes, "CHARGESBEARER") == 0)
            {
                l_strRes = "BEARER";
            }

            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        //INTERNE ENCYCLE2_PHASE5 : 16-06-2023
        //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
        private string m_FormatSqlEntryDetailsInterestRptColName(string p_strColName)
        {
            string l_strRes = p_strColName.ToUpper();
            if (string.Compare(l_strRes, "INTERESTAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "INTERESTCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "INTERESTTYPE") == 0)
            {
                l_strRes = "TYPE";
            }

            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        private string m_FormatSqlEntryDetailsInterestNtfColName(string p_strColName)
        {
            // Notification counterpart. Its output is identical to the report-side entry-detail
            // interest formatter for every input.
            string l_strRes = p_strColName.ToUpper();
            if (string.Compare(l_strRes, "INTERESTAMOUNT") == 0)
            {
                l_strRes = "AMOUNT";
            }
            else if (string.Compare(l_strRes, "INTERESTCURRENCY") == 0)
            {
                l_strRes = "CURRENCY";
            }
            else if (string.Compare(l_strRes, "CREDITDEBITINDICATOR") == 0)
            {
                l_strRes = "CREDITINDICATOR";
            }
            else if (string.Compare(l_strRes, "INTERESTTYPE") == 0)
            {
                l_strRes = "TYPE";
            }

            else
            {
                if (l_strRes.Length > 29) { l_strRes = l_strRes.Substring(0, 29); }
            }
            return l_strRes;
        }
        //Charges
        private string m_GetSqlForEntryCharges(EntryChargesNtf p_oEntryCharges)
        {
            // Three builders are used: one for the final statement, one for the column list and
            // one for the value list. Both lists are filled in the same pass over the properties,
            // so the nth column always lines up with the nth value, whatever order GetProperties
            // returns.
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColName = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColValue = new System.Text.StringBuilder(256);
            // Every public property of the runtime type becomes a candidate column. Adding a
            // public property to EntryChargesNtf therefore adds a column to this insert.
            System.Reflection.PropertyInfo[] l_oPropInfos = p_oEntryCharges.GetType().GetProperties();
            string l_strColName;

            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            //Limit column names to 29 characters
            foreach (System.Reflection.PropertyInfo l_oPropInfo in l_oPropInfos)
            {
                l_strColName = m_FormatSqlEntryChargesNtfColName(l_oPropInfo.Name);
                if (l_oPropInfo.PropertyType == typeof(string))
                {
                    string l_strColValue = (string)l_oPropInfo.GetValue(p_oEntryCharges);
                    // A null or empty string drops both the column and its value, leaving the
                    // row's value to the table. A string of spaces is not empty and is still
                    // written.
                    if (String.IsNullOrEmpty(l_strColValue)) { continue; }

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append("'");
                    // Single quotes are doubled, so it's becomes 'it''s'. Carriage returns and
                    // line feeds become the two-character text \r and \n, which keeps each
                    // statement on one line before its CRLF terminator.
                    l_strbSqlColValue.Append(l_strColValue.Replace("'", "''").Replace("\r", "\\r").Replace("\n", "\\n"));
                    l_strbSqlColValue.Append("',");
                }
                else if (l_oPropInfo.PropertyType == typeof(decimal))
                {
                    // Numeric values are always written, zero included. Invariant culture forces a
                    // point as the decimal separator: 1234.5 prints as 1234.5, whereas 1234,5
                    // would split into two values in the list.
                    decimal l_cValue = (decimal)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_cValue.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(bool))
                {
                    bool l_bValue = (bool)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");
                    // Booleans are written as 1 or 0 without quotes.
                    if (l_bValue) l_strbSqlColValue.Append("1,");
                    else l_strbSqlColValue.Append("0,");
                }
                else if (l_oPropInfo.PropertyType == typeof(long))
                {
                    long l_Value = (long)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_Value);
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime l_dtValue = (DateTime)l_oPropInfo.GetValue(p_oEntryCharges);
                    // default(DateTime) counts as absent and is skipped like an empty string. Any
                    // other value, midnight included, is still written.
                    if (l_dtValue == new DateTime()) continue;
                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    // The backslashes make t, s and both quotes literal, so the value prints as an
                    // ODBC timestamp escape of the form {ts 'yyyy-MM-dd HH:mm:ss'} with the digits
                    // filled in.
                    l_strbSqlColValue.Append(l_dtValue.ToString("{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                    l_strbSqlColValue.Append(",");
                }
                else
                {
                    // Every property type not matched above reaches this int unboxing. A property
                    // of any new type needs its own branch before this else.
                    int l_nValue = (int)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_nValue);
                    l_strbSqlColValue.Append(",");
                }
            }

            // The value list stays empty only when every property was a blank string or an unset
            // date, or there were no properties. In that case an empty string is returned, so
            // appending the result adds nothing.
            if (l_strbSqlColValue.Length != 0)
            {
                // Each column and each value was appended with a trailing comma, and the key
                // written last closes both lists, so no comma needs trimming. Example output:
                // TYPE,AMOUNT,IDENTRY) VALUES ('X',10.5,$$IDENTRY$$).
                l_strbSql.Append("INSERT INTO DTSACCTNTF_E_CHRGS (");
                l_strbSql.Append(l_strbSqlColName.ToString());
                l_strbSql.Append("IDENTRY) VALUES (");
                l_strbSql.Append(l_strbSqlColValue.ToString());
                // The entry key is the literal token $$IDENTRY$$, not a value. The statement can
                // only run after that token has been replaced in the text.
                l_strbSql.Append("$$IDENTRY$$)\r\n");
            }
            return l_strbSql.ToString();
        }
        /// <summary>
        /// Report-side twin of the notification charges builder. It uses the report charges
        /// formatter and the DTSACCTRPT_E_CHRGS table; every other step is the same.
        /// </summary>
        private string m_GetSqlForEntryCharges(EntryChargesRpt p_oEntryCharges)
        {
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColName = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColValue = new System.Text.StringBuilder(256);
            System.Reflection.PropertyInfo[] l_oPropInfos = p_oEntryCharges.GetType().GetProperties();
            string l_strColName;

            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            //Limit column names to 29 characters
            foreach (System.Reflection.PropertyInfo l_oPropInfo in l_oPropInfos)
            {
                l_strColName = m_FormatSqlEntryChargesRptColName(l_oPropInfo.Name);
                if (l_oPropInfo.PropertyType == typeof(string))
                {
                    string l_strColValue = (string)l_oPropInfo.GetValue(p_oEntryCharges);
                    // Blank strings are skipped while numbers and booleans are not, so a charge
                    // row always carries its numeric and boolean columns even when every text
                    // field is empty.
                    if (String.IsNullOrEmpty(l_strColValue)) { continue; }

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append("'");
                    l_strbSqlColValue.Append(l_strColValue.Replace("'", "''").Replace("\r", "\\r").Replace("\n", "\\n"));
                    l_strbSqlColValue.Append("',");
                }
                else if (l_oPropInfo.PropertyType == typeof(decimal))
                {
                    decimal l_cValue = (decimal)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    // decimal.ToString keeps the stored scale, so 10.50m prints as 10.50 and no
                    // rounding happens here.
                    l_strbSqlColValue.Append(l_cValue.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(bool))
                {
                    bool l_bValue = (bool)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");
                    if (l_bValue) l_strbSqlColValue.Append("1,");
                    else l_strbSqlColValue.Append("0,");
                }
                else if (l_oPropInfo.PropertyType == typeof(long))
                {
                    long l_Value = (long)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    // Longs, like the ints in the else branch, are written as plain digits without
                    // quotes.
                    l_strbSqlColValue.Append(l_Value);
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime l_dtValue = (DateTime)l_oPropInfo.GetValue(p_oEntryCharges);
                    // The unset-date check comes before the column name is appended, so skipping
                    // it keeps the two lists aligned.
                    if (l_dtValue == new DateTime()) continue;
                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_dtValue.ToString("{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                    l_strbSqlColValue.Append(",");
                }
                else
                {
                    int l_nValue = (int)l_oPropInfo.GetValue(p_oEntryCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_nValue);
                    l_strbSqlColValue.Append(",");
                }
            }

            if (l_strbSqlColValue.Length != 0)
            {
                // Same statement shape as the notification table; only the table name differs, and
                // the key column and token are the same.
                l_strbSql.Append("INSERT INTO DTSACCTRPT_E_CHRGS (");
                l_strbSql.Append(l_strbSqlColName.ToString());
                l_strbSql.Append("IDENTRY) VALUES (");
                l_strbSql.Append(l_strbSqlColValue.ToString());
                l_strbSql.Append("$$IDENTRY$$)\r\n");
            }
            return l_strbSql.ToString();
        }
        /// <summary>
        /// Remittance status builder: the same loop as the charge builders, but it targets
        /// DTSACCTSTATUS_TRANSACTIONS and uses IDRM and the $$IDRM$$ token as the parent key.
        /// Columns come from the 30-character remittance formatter.
        /// </summary>
        private string m_GetSqlForRemittanceTrnSts(RemittanceTrnSts p_oRmTrnSts)
        {
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColName = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColValue = new System.Text.StringBuilder(256);
            System.Reflection.PropertyInfo[] l_oPropInfos = p_oRmTrnSts.GetType().GetProperties();
            string l_strColName;

            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            foreach (System.Reflection.PropertyInfo l_oPropInfo in l_oPropInfos)
            {
                // Column names follow the 30-character rule, unlike the 29 used for the charges
                // and interest tables.
                l_strColName = m_FormatSqlRemittanceTrnStsColName(l_oPropInfo.Name);
                if (l_oPropInfo.PropertyType == typeof(string))
                {
                    string l_strColValue = (string)l_oPropInfo.GetValue(p_oRmTrnSts);
                    if (String.IsNullOrEmpty(l_strColValue)) { continue; }

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append("'");
                    // Same quoting as the other builders. A value spanning lines, such as first
                    // line CRLF second line, is stored with literal \r\n text between the parts.
                    l_strbSqlColValue.Append(l_strColValue.Replace("'", "''").Replace("\r", "\\r").Replace("\n", "\\n"));
                    l_strbSqlColValue.Append("',");
                }
                else if (l_oPropInfo.PropertyType == typeof(decimal))
                {
                    decimal l_cValue = (decimal)l_oPropInfo.GetValue(p_oRmTrnSts);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_cValue.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(bool))
                {
                    bool l_bValue = (bool)l_oPropInfo.GetValue(p_oRmTrnSts);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");
                    if (l_bValue) l_strbSqlColValue.Append("1,");
                    else l_strbSqlColValue.Append("0,");
                }
                else if (l_oPropInfo.PropertyType == typeof(long))
                {
                    long l_Value = (long)l_oPropInfo.GetValue(p_oRmTrnSts);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_Value);
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime l_dtValue = (DateTime)l_oPropInfo.GetValue(p_oRmTrnSts);
                    // Example: a status object whose execution date was never set produces no
                    // ORIGINALTRNREQEXECUTIONDATE column at all, rather than a year-one timestamp.
                    if (l_dtValue == new DateTime()) continue;
                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_dtValue.ToString("{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                    l_strbSqlColValue.Append(",");
                }
                else
                {
                    int l_nValue = (int)l_oPropInfo.GetValue(p_oRmTrnSts);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_nValue);
                    l_strbSqlColValue.Append(",");
                }
            }

            if (l_strbSqlColValue.Length != 0)
            {
                l_strbSql.Append("INSERT INTO DTSACCTSTATUS_TRANSACTIONS (");
                l_strbSql.Append(l_strbSqlColName.ToString());
                l_strbSql.Append("IDRM) VALUES (");
                l_strbSql.Append(l_strbSqlColValue.ToString());
                // The $$IDRM$$ token must be replaced with the parent key before the statement
                // runs; it is distinct from $$IDENTRY$$, so the two can be substituted separately.
                l_strbSql.Append("$$IDRM$$)\r\n");
            }
            return l_strbSql.ToString();
        }
        //Interests
        private string m_GetSqlForEntryInterest(EntryInterestNtf p_oEntryInterest)
        {
            // Interest builder for notifications, writing DTSACCTNTF_E_INTEREST with the same type
            // rules and the $$IDENTRY$$ token.
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColName = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColValue = new System.Text.StringBuilder(256);
            System.Reflection.PropertyInfo[] l_oPropInfos = p_oEntryInterest.GetType().GetProperties();
            string l_strColName;

            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            //Limit column names to 29 characters
            foreach (System.Reflection.PropertyInfo l_oPropInfo in l_oPropInfos)
            {
                // INTERESTAMOUNT, INTERESTCURRENCY and INTERESTTYPE become AMOUNT, CURRENCY and
                // TYPE here, so these columns have the same names as in the charge tables.
                l_strColName = m_FormatSqlEntryInterestNtfColName(l_oPropInfo.Name);
                if (l_oPropInfo.PropertyType == typeof(string))
                {
                    string l_strColValue = (string)l_oPropInfo.GetValue(p_oEntryInterest);
                    if (String.IsNullOrEmpty(l_strColValue)) { continue; }

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append("'");
                    l_strbSqlColValue.Append(l_strColValue.Replace("'", "''").Replace("\r", "\\r").Replace("\n", "\\n"));
                    l_strbSqlColValue.Append("',");
                }
                else if (l_oPropInfo.PropertyType == typeof(decimal))
                {
                    decimal l_cValue = (decimal)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_cValue.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(bool))
                {
                    bool l_bValue = (bool)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");
                    if (l_bValue) l_strbSqlColValue.Append("1,");
                    else l_strbSqlColValue.Append("0,");
                }
                else if (l_oPropInfo.PropertyType == typeof(long))
                {
                    long l_Value = (long)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_Value);
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime l_dtValue = (DateTime)l_oPropInfo.GetValue(p_oEntryInterest);
                    // An unset date is skipped, while an int or decimal left at zero is still
                    // written as 0. Only strings and dates can be missing from the row.
                    if (l_dtValue == new DateTime()) continue;
                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_dtValue.ToString("{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                    l_strbSqlColValue.Append(",");
                }
                else
                {
                    int l_nValue = (int)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_nValue);
                    l_strbSqlColValue.Append(",");
                }
            }

            if (l_strbSqlColValue.Length != 0)
            {
                l_strbSql.Append("INSERT INTO DTSACCTNTF_E_INTEREST (");
                l_strbSql.Append(l_strbSqlColName.ToString());
                l_strbSql.Append("IDENTRY) VALUES (");
                l_strbSql.Append(l_strbSqlColValue.ToString());
                l_strbSql.Append("$$IDENTRY$$)\r\n");
            }
            return l_strbSql.ToString();
        }
        /// <summary>
        /// Report-side interest builder; it differs from the notification one only in its formatter
        /// and in the DTSACCTRPT_E_INTEREST table.
        /// </summary>
        private string m_GetSqlForEntryInterest(EntryInterestRpt p_oEntryInterest)
        {
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColName = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColValue = new System.Text.StringBuilder(256);
            System.Reflection.PropertyInfo[] l_oPropInfos = p_oEntryInterest.GetType().GetProperties();
            string l_strColName;

            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            //Limit column names to 29 characters
            foreach (System.Reflection.PropertyInfo l_oPropInfo in l_oPropInfos)
            {
                l_strColName = m_FormatSqlEntryInterestRptColName(l_oPropInfo.Name);
                if (l_oPropInfo.PropertyType == typeof(string))
                {
                    string l_strColValue = (string)l_oPropInfo.GetValue(p_oEntryInterest);
                    if (String.IsNullOrEmpty(l_strColValue)) { continue; }

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append("'");
                    l_strbSqlColValue.Append(l_strColValue.Replace("'", "''").Replace("\r", "\\r").Replace("\n", "\\n"));
                    l_strbSqlColValue.Append("',");
                }
                else if (l_oPropInfo.PropertyType == typeof(decimal))
                {
                    decimal l_cValue = (decimal)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    // An interest rate held as a decimal such as 0.0125 is written exactly as
                    // 0.0125, since no format string limits the digits.
                    l_strbSqlColValue.Append(l_cValue.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(bool))
                {
                    bool l_bValue = (bool)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");
                    if (l_bValue) l_strbSqlColValue.Append("1,");
                    else l_strbSqlColValue.Append("0,");
                }
                else if (l_oPropInfo.PropertyType == typeof(long))
                {
                    long l_Value = (long)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_Value);
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime l_dtValue = (DateTime)l_oPropInfo.GetValue(p_oEntryInterest);
                    if (l_dtValue == new DateTime()) continue;
                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_dtValue.ToString("{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                    l_strbSqlColValue.Append(",");
                }
                else
                {
                    int l_nValue = (int)l_oPropInfo.GetValue(p_oEntryInterest);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_nValue);
                    l_strbSqlColValue.Append(",");
                }
            }

            if (l_strbSqlColValue.Length != 0)
            {
                // With no columns collected, this block is skipped and the method returns an empty
                // string instead of an INSERT with only IDENTRY.
                l_strbSql.Append("INSERT INTO DTSACCTRPT_E_INTEREST (");
                l_strbSql.Append(l_strbSqlColName.ToString());
                l_strbSql.Append("IDENTRY) VALUES (");
                l_strbSql.Append(l_strbSqlColValue.ToString());
                l_strbSql.Append("$$IDENTRY$$)\r\n");
            }
            return l_strbSql.ToString();
        }
        //EntryDetailsCharges
        private string m_GetSqlForEntryDetailsCharges(EntryDetailsChargesNtf p_oEntryDetailsCharges)
        {
            // Entry-detail charges builder for notifications. It uses IDENTRYDETAILS as the key
            // column and, unlike the other builders, ends the statement with an SQL expression
            // chosen by DsnFiType instead of a $$ token.
            System.Text.StringBuilder l_strbSql = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColName = new System.Text.StringBuilder(256);
            System.Text.StringBuilder l_strbSqlColValue = new System.Text.StringBuilder(256);
            System.Reflection.PropertyInfo[] l_oPropInfos = p_oEntryDetailsCharges.GetType().GetProperties();
            string l_strColName;

            //BUG 5273  DEVELOPMENT OF BSTM/BSTR - 27/02/2019
            //Limit column names to 29 characters
            foreach (System.Reflection.PropertyInfo l_oPropInfo in l_oPropInfos)
            {
                // Uses the entry-detail charges formatter, whose renames match the entry charges
                // ones, so both charge tables name their columns alike.
                l_strColName = m_FormatSqlEntryDetailsChargesNtfColName(l_oPropInfo.Name);
                if (l_oPropInfo.PropertyType == typeof(string))
                {
                    string l_strColValue = (string)l_oPropInfo.GetValue(p_oEntryDetailsCharges);
                    if (String.IsNullOrEmpty(l_strColValue)) { continue; }

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append("'");
                    l_strbSqlColValue.Append(l_strColValue.Replace("'", "''").Replace("\r", "\\r").Replace("\n", "\\n"));
                    l_strbSqlColValue.Append("',");

                }
                else if (l_oPropInfo.PropertyType == typeof(decimal))
                {
                    decimal l_cValue = (decimal)l_oPropInfo.GetValue(p_oEntryDetailsCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_cValue.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(bool))
                {
                    bool l_bValue = (bool)l_oPropInfo.GetValue(p_oEntryDetailsCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");
                    if (l_bValue) l_strbSqlColValue.Append("1,");
                    else l_strbSqlColValue.Append("0,");
                }
                else if (l_oPropInfo.PropertyType == typeof(long))
                {
                    long l_Value = (long)l_oPropInfo.GetValue(p_oEntryDetailsCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_Value);
                    l_strbSqlColValue.Append(",");
                }
                else if (l_oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime l_dtValue = (DateTime)l_oPropInfo.GetValue(p_oEntryDetailsCharges);
                    if (l_dtValue == new DateTime()) continue;
                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_dtValue.ToString("{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                    l_strbSqlColValue.Append(",");
                }
                else
                {
                    int l_nValue = (int)l_oPropInfo.GetValue(p_oEntryDetailsCharges);

                    l_strbSqlColName.Append(l_strColName);
                    l_strbSqlColName.Append(",");

                    l_strbSqlColValue.Append(l_nValue);
                    l_strbSqlColValue.Append(",");
                }
            }

            // The key column IDENTRYDETAILS closes the column list, and the value that fills it is
            // appended on the next lines.
            if (l_strbSqlColValue.Length != 0)
            {
                l_strbSql.Append("INSERT INTO DTSACCTNTF_ED_CHRGS (");
                l_strbSql.Append(l_strbSqlColName.ToString());
                l_strbSql.Append("IDENTRYDETAILS) VALUES (");
                l_strbSql.Append(l_strbSqlColValue.ToString());
                // When DsnFiType is 1, the key is the largest IDENTRYDETAILS in the
                // @InsertedEntryDetails table variable, so the statement has to run in the same
                // batch after rows are put there. Any other value emits the name
                // l_iIdEntryDetails, which the surrounding script has to define.
                l_strbSql.Append((DsnFiType == 1 ? ("(SELECT max(IDENTRYDETAILS) FROM @InsertedEntryDetails)") : "l_iIdEntryDetails") + ")\r\n");
            }
            return l_strbSql.ToString();
        }
    }
}

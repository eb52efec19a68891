/*
 * Exports bank entries created after a given timestamp to a JSON file shaped as
 * {"datalist":[{...},{...}]}. The caller picks one of two fixed queries by type. Each result row
 * is turned into one JSON object of quoted string values, with nulls written as empty strings. An
 * open connection and the output writer hold all the state, and both are released whether the
 * export finishes or fails.
 */
using System;
using System.Web;
using DTSCOMMONPAY;
using UMAPILib;
using System.Globalization;
using System.IO;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        /// <summary>
        /// Only "PRELEV" and "CREDIT" are accepted for p_strType, and the check is case-sensitive.
        /// p_strLastrun goes inside an ODBC {ts '...'} escape, so it must be timestamp text in the
        /// yyyy-mm-dd hh:mm:ss form. Only rows whose DATECREA is strictly later than that value are
        /// exported.
        /// </summary>
        public void OperationGetDataToCtrl(UMAPIUser p_oLoggedUser, string p_strFilePath, string p_strLastrun, string p_strType)
        {

            ADODB.Connection Conn = new ADODB.Connection();
            ADODB.Command Cmd = new ADODB.Command();
            ADODB.Recordset rsscr = new ADODB.Recordset();
            object oMissing = Type.Missing;
            // Doubling each single quote keeps the value inside the quoted {ts '...'} literal it
            // is joined into. A null argument becomes an empty string.
            string strLastrun = (p_strLastrun ?? "").Replace("'", "''");

            try
            {
                // The -1 options value leaves the connection mode unspecified. If Open throws,
                // control goes to the catch before the output file is created.
                Conn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                Cmd.ActiveConnection = Conn;

                // StreamWriter overwrites any existing file. The using block flushes and closes it
                // even when an exception escapes, which can leave a file that holds only the start
                // of the JSON.
                using (StreamWriter w = new StreamWriter(p_strFilePath))
                {
                    // The opening text is written before the type is checked, so an unknown type
                    // still leaves this fragment in the file.
                    w.Write(@"{""datalist"":[");

                    if (p_strType == "PRELEV")
                    {
                        // CNT counts all details of the row's entry. CNTMDTE counts only the
                        // details of that entry sharing this row's mandate and creditor. A
                        // BTCINTERNE value with a fixed prefix limits the rows to one kind of
                        // entry.
                        Cmd.CommandText = @"SELECT (SELECT COUNT(*) FROM DTSACCTNTF_ENTRYDETAILS T1 WHERE T1.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY) AS CNT, (SELECT COUNT(*) FROM DTSACCTNTF_ENTRYDETAILS T2 WHERE T2.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY AND T2.MANDATEID = DTSACCTNTF_ENTRYDETAILS.MANDATEID AND T2.CREDITORID = DTSACCTNTF_ENTRYDETAILS.CREDITORID) AS CNTMDTE, DTSACCTNTF_NOTIFICATION.LOCALACCOUNTID," +
                        @"DTSACCTNTF_NOTIFICATION.CREATIONDATETIME,DTSACCTNTF_NOTIFICATION.NOTIFICATIONID,DTSACCTNTF_ENTRYDETAILS.MANDATEID,DTSACCTNTF_ENTRYDETAILS.CREDITORID,DTSACCTNTF_ENTRYDETAILS.ENDTOENDID,DTSACCTNTF_ENTRY.AMOUNT,DTSACCTNTF_ENTRYDETAILS.INSTRUCTEDAMOUNT,DTSACCTNTF_ENTRY.CURRENCY,DTSACCTNTF_ENTRY.ACCOUNTSERVICERREFERENCE AS ENTRYACCOUNTSERVICERREFERENCE,DTSACCTNTF_ENTRYDETAILS.ACCOUNTSERVICERREFERENCE AS ENTRYDETAILSACCOUNTSERVICERREFERENCE," +
                        @"DTSACCTNTF_ENTRY.BOOKINGDATETIME FROM DTSACCTNTF_NOTIFICATION,DTSACCTNTF_ENTRY,DTSACCTNTF_ENTRYDETAILS where DTSACCTNTF_NOTIFICATION.IDNTF = DTSACCTNTF_ENTRY.IDNTF AND DTSACCTNTF_ENTRY.IDENTRY = DTSACCTNTF_ENTRYDETAILS.IDENTRY AND DTSACCTNTF_ENTRY.BTCINTERNE LIKE '00060009%' AND DTSACCTNTF_ENTRY.DATECREA > {ts '" + strLastrun + @"'}";

                        // The first argument receives the affected-record count, which is not used
                        // afterwards. The -1 leaves the command type unspecified.
                        rsscr = Cmd.Execute(out oMissing, Type.Missing, -1);

                        // nh counts the objects written so far, so that only the first object is
                        // written without a leading comma.
                        int nh = 0;
                        while (rsscr.EOF == false)
                        {
                            int intCNT = (int)rsscr["CNT"];
                            int intCNTMANDATEID = (int)rsscr["CNTMDTE"];
                            // Text fields go through JavaScriptStringEncode so that quotes,
                            // backslashes and control characters cannot break the JSON string they
                            // are placed in.
                            string strLocalAccountId = DBNull.Value.Equals(rsscr["LOCALACCOUNTID"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["LOCALACCOUNTID"]));
                            // Dates are cut to their day in invariant culture. For example, a
                            // booking at 14:30 on some day yields only that day in yyyy-MM-dd.
                            string strCreationDate = DBNull.Value.Equals(rsscr["CREATIONDATETIME"]) ? "" : ((DateTime)rsscr["CREATIONDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strNotificationId = DBNull.Value.Equals(rsscr["NOTIFICATIONID"]) ? "" : ((Int64)rsscr["NOTIFICATIONID"]).ToString();
                            string strMandateId = DBNull.Value.Equals(rsscr["MANDATEID"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["MANDATEID"]));
                            string strCreditorId = DBNull.Value.Equals(rsscr["CREDITORID"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["CREDITORID"]));
                            string strEndToEndId = DBNull.Value.Equals(rsscr["ENDTOENDID"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["ENDTOENDID"]));
                            // With invariant culture a decimal always uses a dot, so 1234.5 is
                            // written as "1234.5" whatever the server locale is.
                            string strAmount = DBNull.Value.Equals(rsscr["AMOUNT"]) ? "" : ((Decimal)rsscr["AMOUNT"]).ToString(CultureInfo.InvariantCulture);
                            string strInstructedAmount = DBNull.Value.Equals(rsscr["INSTRUCTEDAMOUNT"]) ? "" : ((Decimal)rsscr["INSTRUCTEDAMOUNT"]).ToString(CultureInfo.InvariantCulture);
                            string strCurrency = DBNull.Value.Equals(rsscr["CURRENCY"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["CURRENCY"]));
                            string strEntryReference = DBNull.Value.Equals(rsscr["ENTRYACCOUNTSERVICERREFERENCE"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["ENTRYACCOUNTSERVICERREFERENCE"]));
                            string strDetailReference = DBNull.Value.Equals(rsscr["ENTRYDETAILSACCOUNTSERVICERREFERENCE"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["ENTRYDETAILSACCOUNTSERVICERREFERENCE"]));
                            string strBookingDate = DBNull.Value.Equals(rsscr["BOOKINGDATETIME"]) ? "" : ((DateTime)rsscr["BOOKINGDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);

                            if (nh == 0) w.Write(@"{"); else w.Write(@",{");

                            // When an entry has exactly one detail, the entry's own amount and
                            // reference are used. Otherwise each detail reports its
                            // INSTRUCTEDAMOUNT and its own reference. For example, an entry of 300
                            // split into details of 100 and 200 gives two objects carrying 100 and
                            // 200. All values, cntmdte included, are written as JSON strings.
                            w.Write(@"""localaccountid"":""{0}"",""creationdatetime"":""{1}"",""notificationid"":""{2}"",""mandateid"":""{3}"",""creditorid"":""{4}"",""endtoendid"":""{5}"",""amount"":""{6}"",""currency"":""{7}"",""accountservicerreference"":""{8}"",""cntmdte"":""{9}"",""bookingdatetime"":""{10}""", strLocalAccountId, strCreationDate, strNotificationId, strMandateId, strCreditorId, strEndToEndId, (intCNT == 1 ? strAmount : strInstructedAmount), strCurrency, (intCNT == 1 ? strEntryReference : strDetailReference), intCNTMANDATEID, strBookingDate);

                            w.Write(@"}");

                            nh++;
                            rsscr.MoveNext();
                        }
                        // The recordset is closed here on the success path only.
                        rsscr.Close();
                        rsscr = null;
                    }

                    else if (p_strType == "CREDIT")
                    {
                        // UNION ALL joins statement entries and notification entries, and it keeps
                        // duplicates. The notification id is renamed STATEMENTID so that both
                        // halves share the same column names. The CASE expression flips the credit
                        // flag for reversed entries and keeps a row only when the result is 1. For
                        // example, reversal 1 with credit 0 gives 1, so the row is kept, while
                        // reversal 1 with credit 1 gives 0, so it is dropped. Rows without a
                        // debtor name are excluded.
                        Cmd.CommandText = @"SELECT " +
                        "DTSACCTSTMT_STATEMENT.LOCALACCOUNTID,DTSACCTSTMT_STATEMENT.CREATIONDATETIME,DTSACCTSTMT_STATEMENT.STATEMENTID,DTSACCTSTMT_ENTRYDETAILS.DEBTORNAME,DTSACCTSTMT_ENTRY.AMOUNT,DTSACCTSTMT_ENTRYDETAILS.INSTRUCTEDAMOUNT,DTSACCTSTMT_ENTRY.CURRENCY, DTSACCTSTMT_ENTRY.BOOKINGDATETIME, DTSACCTSTMT_ENTRYDETAILS.ENDTOENDID, (SELECT COUNT(*) FROM DTSACCTSTMT_ENTRYDETAILS DET WHERE DET.IDENTRY = DTSACCTSTMT_ENTRY.IDENTRY) AS NBDETAILS FROM DTSACCTSTMT_STATEMENT,DTSACCTSTMT_ENTRY,DTSACCTSTMT_ENTRYDETAILS WHERE DTSACCTSTMT_STATEMENT.IDSTMT = DTSACCTSTMT_ENTRY.IDSTMT AND DTSACCTSTMT_ENTRY.IDENTRY = DTSACCTSTMT_ENTRYDETAILS.IDENTRY AND DTSACCTSTMT_ENTRY.REFERENCE <> N'_NO_MVT_SAGE_' AND CASE WHEN DTSACCTSTMT_ENTRY.RESERVALINDICATOR = 1 THEN CASE WHEN DTSACCTSTMT_ENTRY.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE DTSACCTSTMT_ENTRY.CREDITINDICATOR END = 1 AND DTSACCTSTMT_ENTRYDETAILS.DEBTORNAME IS NOT NULL AND DTSACCTSTMT_ENTRY.DATECREA > {ts '" + strLastrun + @"'} " +
                        "UNION ALL " +
                        @"SELECT " +
                        "DTSACCTNTF_NOTIFICATION.LOCALACCOUNTID,DTSACCTNTF_NOTIFICATION.CREATIONDATETIME,DTSACCTNTF_NOTIFICATION.NOTIFICATIONID AS STATEMENTID,DTSACCTNTF_ENTRYDETAILS.DEBTORNAME,DTSACCTNTF_ENTRY.AMOUNT,DTSACCTNTF_ENTRYDETAILS.INSTRUCTEDAMOUNT,DTSACCTNTF_ENTRY.CURRENCY, DTSACCTNTF_ENTRY.BOOKINGDATETIME, DTSACCTNTF_ENTRYDETAILS.ENDTOENDID, (SELECT COUNT(*) FROM DTSACCTNTF_ENTRYDETAILS DET WHERE DET.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY) AS NBDETAILS FROM DTSACCTNTF_NOTIFICATION,DTSACCTNTF_ENTRY,DTSACCTNTF_ENTRYDETAILS WHERE DTSACCTNTF_NOTIFICATION.IDNTF = DTSACCTNTF_ENTRY.IDNTF AND DTSACCTNTF_ENTRY.BTCINTERNE LIKE '00060006%' AND DTSACCTNTF_ENTRY.IDENTRY = DTSACCTNTF_ENTRYDETAILS.IDENTRY AND CASE WHEN DTSACCTNTF_ENTRY.REVERSALINDICATOR = 1 THEN CASE WHEN DTSACCTNTF_ENTRY.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE DTSACCTNTF_ENTRY.CREDITINDICATOR END = 1 AND DTSACCTNTF_ENTRYDETAILS.DEBTORNAME IS NOT NULL AND DTSACCTNTF_ENTRY.DATECREA > {ts '" + strLastrun + @"'}";
                        rsscr = Cmd.Execute(out oMissing, Type.Missing, -1);

                        int ch = 0;
                        while (rsscr.EOF == false)
                        {
                            // NBDETAILS plays the same role as CNT in the PRELEV branch and picks
                            // between the entry amount and the instructed amount below.
                            int intCNT = (int)rsscr["NBDETAILS"];
                            string strLocalAccountId = DBNull.Value.Equals(rsscr["LOCALACCOUNTID"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["LOCALACCOUNTID"]));
                            string strCreationDate = DBNull.Value.Equals(rsscr["CREATIONDATETIME"]) ? "" : ((DateTime)rsscr["CREATIONDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strStatementId = DBNull.Value.Equals(rsscr["STATEMENTID"]) ? "" : ((Int64)rsscr["STATEMENTID"]).ToString();
                            string strDebtorName = DBNull.Value.Equals(rsscr["DEBTORNAME"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["DEBTORNAME"]));
                            string strEndToEndId = DBNull.Value.Equals(rsscr["ENDTOENDID"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["ENDTOENDID"]));
                            string strAmount = DBNull.Value.Equals(rsscr["AMOUNT"]) ? "" : ((Decimal)rsscr["AMOUNT"]).ToString(CultureInfo.InvariantCulture);
                            string strInstructedAmount = DBNull.Value.Equals(rsscr["INSTRUCTEDAMOUNT"]) ? "" : ((Decimal)rsscr["INSTRUCTEDAMOUNT"]).ToString(CultureInfo.InvariantCulture);
                            string strCurrency = DBNull.Value.Equals(rsscr["CURRENCY"]) ? "" : HttpUtility.JavaScriptStringEncode((String)(rsscr["CURRENCY"]));
                            string strBookingDate = DBNull.Value.Equals(rsscr["BOOKINGDATETIME"]) ? "" : ((DateTime)rsscr["BOOKINGDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);

                            if (ch == 0) w.Write(@"{"); else w.Write(@",{");

                            // Unlike the PRELEV branch, the objects here carry debtorname and
                            // statementid, and they have no mandate, creditor or reference fields.
                            w.Write(@"""localaccountid"":""{0}"",""creationdatetime"":""{1}"",""statementid"":""{2}"",""debtorname"":""{3}"",""endtoendid"":""{4}"",""amount"":""{5}"",""currency"":""{6}"",""bookingdatetime"":""{7}""", strLocalAccountId, strCreationDate, strStatementId, strDebtorName, strEndToEndId, (intCNT == 1 ? strAmount : strInstructedAmount), strCurrency, strBookingDate);

                            w.Write(@"}");

                            ch++;
                            rsscr.MoveNext();
                        }
                        rsscr.Close();
                        rsscr = null;
                    }
                    else
                    {
                        // An unrecognised type is thrown inside the using block, so the writer is
                        // disposed and the catch below closes the connection.
                        throw new Exception("UNKNOWN DATA TYPE.");
                    }

                    // The connection is closed before the JSON is finished. Because Conn is then
                    // set to null, the catch skips it if the final write fails.
                    Cmd = null;
                    Conn.Close();
                    Conn = null;

                    // This closes the array and the root object. With zero rows the file holds
                    // just {"datalist":[]}.
                    w.Write(@"]}");
                }
            }
            catch (Exception el)
            {
                // The null check covers a connection that was already closed and released above.
                // The state check avoids calling Close on a connection whose Open failed.
                if (Conn != null)
                    if (Conn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                        Conn.Close();
                // The exception is passed on to the caller after cleanup. By this point the using
                // block has already closed the output file.
                throw el;
            }
        }
    }
}

/*
 * Reads and writes report definitions through ADODB: a header row in DTSREPORT, plus name/value
 * setting rows in DTSREPORTDATA that are linked to it by RPTID. ReportCreate opens a connection
 * from the logged user's ActiveConnection and starts a transaction. It runs the origin and account
 * checks, then inserts the header with bound parameters. It then finds that header again by name
 * and origin through m_ReportFindWithName to learn its elmntid, and calls m_InsertReportData to
 * add one setting row per non-null field. It commits only at the end. GetReportFromElmntid and
 * ReportGetData read a header and its settings back, and m_SqlText and m_SqlNumber turn values
 * into SQL literals for the statements that are built as text.
 */
using System;

using ADODB;        
using UMAPILib;

namespace DALLEMEX
{
    public partial class REPORTSTMT
    {

        /// <summary>
        /// Uses its own connection, opened from the user's connection string. Selects the header
        /// whose RPTID equals p_elmntid and hands the current (first) row to m_FillReport with the
        /// flag set to false. When no row matches, p_oReport is left exactly as the caller passed
        /// it.
        /// </summary>
        public void GetReportFromElmntid(UMAPIUser p_oLoggedUser, long p_elmntid, ref REPORTSTMT.Report p_oReport)
        {
            Connection oConn = new Connection();
            Command oCmd = new Command();
            Recordset oRst = new Recordset();
            try
            {
                // User and password are passed as empty strings, so the credentials must come from
                // the connection string held in p_oLoggedUser.ActiveConnection.
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;
                oCmd.CommandText = String.Format("SELECT * FROM DTSREPORT WHERE RPTID = {0}",p_elmntid);
                object RecordsAffected;
                oRst = oCmd.Execute(out RecordsAffected, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                // Only the first returned row is used. EOF right after Execute means the id
                // matched nothing.
                if (!oRst.EOF){m_FillReport(p_oReport, oRst,false);}
                oConn.Close();
                oConn = null;
            }
            catch (Exception ex)
            {
                // Close is attempted only while the connection is open, so a failure inside Open
                // itself does not raise a second error from Close. The original exception is then
                // rethrown to the caller.
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Runs on the caller's connection, and so inside its open transaction, which lets
        /// ReportCreate see the header row it has just inserted but not yet committed. The match is
        /// on RPTNAME and RPTVPNAME, restricted to RPTTYPE 1 to 4, with apostrophes doubled by
        /// m_SqlText. For example, a name d'or is sent as N'd''or'. With no ORDER BY, the first row
        /// the provider returns is the one copied into p_oReport. With no match, p_oReport keeps
        /// its incoming values, including elmntid.
        /// </summary>
        private void m_ReportFindWithName(Connection p_oConn, ref REPORTSTMT.Report p_oReport)
        {
            Command oCmd = new Command();
            Recordset oRst = new Recordset();
            oCmd.ActiveConnection = p_oConn;
            oCmd.CommandText = String.Format("SELECT * FROM DTSREPORT WHERE RPTTYPE IN (1,2,3,4) AND RPTNAME = N'{0}' AND RPTVPNAME = N'{1}'", m_SqlText(p_oReport.name), m_SqlText(p_oReport.origin));
            object RecordsAffected;
            oRst = oCmd.Execute(out RecordsAffected, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
            if (!oRst.EOF)
            {
                m_FillReport(p_oReport, oRst,false);
            }
            // Only the recordset is closed. The connection belongs to the caller, which keeps
            // using it within the same transaction.
            oRst.Close();
            oCmd = null;
        }


        /// <summary>
        /// Loads every DTSREPORTDATA row whose RPTID equals p_oReport.elmntid and passes each one
        /// in turn to m_FillReportData, in the order the provider returns them. All calls write
        /// into the same p_oReportData object. Zero rows leave it unchanged.
        /// </summary>
        public void ReportGetData(UMAPIUser p_oLoggedUser, REPORTSTMT.Report p_oReport, ref REPORTSTMT.ReportData p_oReportData)
        {
            Connection oConn = new Connection();
            Command oCmd = new Command();
            Recordset oRst = new Recordset();
            object missing = System.Type.Missing;
            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;
                oCmd.CommandText = String.Format("SELECT * FROM DTSREPORTDATA WHERE RPTID = {0}",p_oReport.elmntid);
                object RecordsAffected;
                oRst = oCmd.Execute(out RecordsAffected, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                while (!oRst.EOF)
                {
                    m_FillReportData(p_oReportData, oRst); 
                    // Advancing the cursor is what ends the loop at EOF. Without it the same row
                    // would be passed again forever.
                    oRst.MoveNext();
                }
                oRst.Close();
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception ex)
            {
                // Closes the connection only if it is still open, then rethrows, so the caller
                // sees the failure.
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Converts the value to text and doubles every single quote so it can sit inside an N'...'
        /// literal. For example, d'or becomes d''or. Convert.ToString turns null into an empty
        /// string, so a null value yields an empty literal rather than an exception.
        /// </summary>
        private static string m_SqlText(object p_value)
        {
            return Convert.ToString(p_value).Replace("'", "''");
        }

        /// <summary>
        /// Round-trips the value through decimal with the invariant culture, so the literal always
        /// uses a dot as decimal separator and has no grouping. For example, "1,234.50" parses with
        /// NumberStyles.Number and is emitted as 1234.50, and "7" stays 7. Text that is not a
        /// number, including the empty string that Convert.ToString gives for null, makes
        /// Decimal.Parse throw FormatException.
        /// </summary>
        private static string m_SqlNumber(object p_value)
        {
            return Decimal.Parse(Convert.ToString(p_value, System.Globalization.CultureInfo.InvariantCulture),
                System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture)
                .ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
        
        /// <summary>
        /// Writes one DTSREPORTDATA row per non-null field, reusing a single command. Each row
        /// carries the report id, a fixed RPTDATANAME key, and the value in the column that matches
        /// its kind: TSHORT for numbers, TVARCHAR for account and bank codes, TDATETIME for parsed
        /// dates. A null field adds no row. Because it runs on the caller's connection, all inserts
        /// belong to the ReportCreate transaction. The first exception stops the remaining inserts
        /// and lets the caller roll back the ones already executed.
        /// </summary>
        private void m_InsertReportData(UMAPIUser p_oLoggedUser, Connection p_oConn, long p_elmntid, REPORTSTMT.ReportData p_oReportData)
        {
            Command oCmd = new Command();
            object oRecordsAffected = System.Type.Missing;

            oCmd.ActiveConnection = p_oConn;

            // A non-null value that is not numeric text throws inside m_SqlNumber, after any
            // earlier rows were already sent.
            if (p_oReportData.imppertyp != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'IMPPERTYP', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.imppertyp));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing,(int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.curimpperval != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'CURIMPPERVAL', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.curimpperval));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.fiximpdatefrom != null)
            {
                // Date fields must match yyyy-MM-dd exactly, a four-digit year with two-digit
                // month and day joined by hyphens; any other form throws FormatException. The
                // parsed DateTime and the user's Workgroup are handed to Schema.SQLDate, whose
                // result is placed unquoted in the VALUES list.
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATEFROM', {1})",
                    p_elmntid, 
                    Schema.SQLDate(DateTime.ParseExact(p_oReportData.fiximpdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),p_oLoggedUser.Workgroup));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing,(int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.fiximpdateto != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATETO', {1})",
                	p_elmntid, 
                	Schema.SQLDate(DateTime.ParseExact(p_oReportData.fiximpdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),p_oLoggedUser.Workgroup));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.allaccounts != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'ALLACCOUNTS', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.allaccounts));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            // Adds one ACCOUNT row per list entry, in list order. An empty list adds none, and
            // repeated entries become repeated rows.
            if (p_oReportData.accounts != null) 
            {
                for (int i = 0; i < p_oReportData.accounts.Count; i++)
                {
                    oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'ACCOUNT', N'{1}')",
                        p_elmntid, m_SqlText(p_oReportData.accounts[i]));
                    oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
            }


            if (p_oReportData.allbanks != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'ALLBANKS', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.allbanks));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            // Same pattern as the accounts: one BANK row per entry, each code escaped with
            // m_SqlText.
            if (p_oReportData.banks != null) 
            {
                for (int i = 0; i < p_oReportData.banks.Count; i++)
                {
                    oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'BANK', N'{1}')",
                        p_elmntid, m_SqlText(p_oReportData.banks[i]));
                    oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
            }

            if (p_oReportData.group != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'GROUP', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.group));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.subgroup != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'SUBGROUP', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.subgroup));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.sort1 != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'SORT1', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.sort1));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.sort2 != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'SORT2', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.sort2));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.sort3 != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'SORT3', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.sort3));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.execdatefrom != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'EXECDATEFROM', {1})",
                	p_elmntid,
                	Schema.SQLDate(DateTime.ParseExact(p_oReportData.execdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),p_oLoggedUser.Workgroup));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.execdateto != null)
            {
                // Unlike EXECDATEFROM and EXECDATETODATE, this value goes through m_SqlNumber into
                // TSHORT, so it must be numeric text rather than a yyyy-MM-dd date.
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'EXECDATETO', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.execdateto));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }


            // Parsed and formatted like the other date fields, so it must be in yyyy-MM-dd form.
            if (p_oReportData.execdatetodate != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'EXECDATETODATE', {1})",
                    p_elmntid,
                    Schema.SQLDate(DateTime.ParseExact(p_oReportData.execdatetodate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),p_oLoggedUser.Workgroup));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.execdatetonb != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'EXECDATETONB', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.execdatetonb));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            // Each period field from here to the end maps one to one onto a key of the same name
            // stored in TSHORT. The block order only decides the order in which rows are inserted.
            if (p_oReportData.periodtype != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODTYPE', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodtype));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.perioddaynb != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODDAYNB', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.perioddaynb));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweeknb != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKNB', {1})",
                    p_elmntid, m_SqlNumber(p_oReportData.periodweeknb));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweekmonday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKMONDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweekmonday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweektuesday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKTUESDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweektuesday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweekwednesday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKWEDNESDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweekwednesday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweekthursday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKTHURSDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweekthursday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweekfriday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKFRIDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweekfriday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweeksaturday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKSATURDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweeksaturday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodweeksunday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKSUNDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodweeksunday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodmonth != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTH', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodmonth));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodmonthnumday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHNUMDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodmonthnumday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodmonthnumnb != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHNUMNB', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodmonthnumnb));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodmonthrankpos != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKPOS', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodmonthrankpos));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodmonthrankday != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKDAY', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodmonthrankday));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

            if (p_oReportData.periodmonthranknb != null)
            {
                oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKNB', {1})", 
                    p_elmntid, m_SqlNumber(p_oReportData.periodmonthranknb));
                oCmd.Execute(out oRecordsAffected, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
            }

        }

        /// <summary>
        /// Creates a report and its settings as one unit. The steps must run in this order: the
        /// checks run before anything is written; the header must exist before m_ReportFindWithName
        /// can return its elmntid; and that id must be known before the setting rows, which carry
        /// it as RPTID, are inserted. On success, p_oReport has been refreshed from the stored
        /// header row. On any failure, the transaction is rolled back and the exception is
        /// rethrown.
        /// </summary>
        public void ReportCreate(UMAPIUser p_oLoggedUser, ref REPORTSTMT.Report p_oReport, REPORTSTMT.ReportData p_oReportData)
        {
            Connection oConn = new Connection();
            object oRecordsAffected = System.Type.Missing;
            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                // The transaction is opened before the checks and inserts, so every statement
                // below commits or rolls back together.
                oConn.BeginTrans();
                m_CheckOrigin(oConn, p_oReport.origin);
                // Accounts are checked only when a list is supplied; a null list skips both the
                // check and the ACCOUNT rows.
                if (p_oReportData.accounts != null)
                    m_CheckAccounts(p_oLoggedUser, p_oReportData.accounts);
                // Only its ActivateBankreport flag is read, to pick the status value bound below.
                UMAPILib.PasswordPolicyWeb oPasswordPolicyWeb = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
                Command oCmd = new Command();
                oCmd.ActiveConnection = oConn;
                // Placeholders are positional, so the parameters must be appended in exactly the
                // order of the column list; the names given to CreateParameter are labels only.
                // Because values are bound here, they are not escaped the way m_SqlText escapes
                // them elsewhere.
                oCmd.CommandText = "INSERT INTO DTSREPORT(RPTUSERCODE,RPTRUNUSERCODE,RPTLCID,RPTVPNAME,RPTTYPE,RPTSUBTYPE,RPTNAME,RPTTITLE,RPTFORMAT,RPTSTATUS) VALUES (?,?,?,?,?,?,?,?,?,?)";
                // Tracks the position of the parameter just appended, so NumericScale and
                // Precision can be set on it. It must be incremented after every Append, including
                // those without numeric settings, or later settings would land on the wrong
                // parameter.
                int V_INDEX = 0;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTUSERCODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                V_INDEX++;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTRUNUSERCODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oReport.foruser));
                V_INDEX++;
                // Int32.Parse throws for null or non-numeric text, here and for type, subtype and
                // format, before any row is written. A precision of 5 with scale 0 admits whole
                // numbers of up to five digits.
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTLCID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Int32.Parse(p_oReport.language)));
                oCmd.Parameters[V_INDEX].NumericScale = 0;
                oCmd.Parameters[V_INDEX].Precision = 5;
                V_INDEX++;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTVPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oReport.origin));
                V_INDEX++;
                // A precision of 1 admits a single digit, 0 to 9. The later lookup only matches
                // types 1 to 4, so a header stored with any other type is not found again, and
                // elmntid keeps its incoming value for the setting rows.
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Int32.Parse(p_oReport.type)));
                oCmd.Parameters[V_INDEX].NumericScale = 0;
                oCmd.Parameters[V_INDEX].Precision = 1;
                V_INDEX++;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTSUBTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Int32.Parse(p_oReport.subtype)));
                oCmd.Parameters[V_INDEX].NumericScale = 0;
                oCmd.Parameters[V_INDEX].Precision = 1;
                V_INDEX++;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 16, p_oReport.name));
                V_INDEX++;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTTITLE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 80, p_oReport.title));
                V_INDEX++;
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTFORMAT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Int32.Parse(p_oReport.format)));
                oCmd.Parameters[V_INDEX].NumericScale = 0;
                oCmd.Parameters[V_INDEX].Precision = 1;
                V_INDEX++;
                // Bound under the label STATUS for the RPTSTATUS column, which works only because
                // binding goes by position, not by name.
                oCmd.Parameters.Append(oCmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50,
                    oPasswordPolicyWeb.ActivateBankreport ? _STATUS_INACTIF_ : _STATUS_ACTIF_)); //Statut param : si PasswordPolicyWeb.ActivateBankreport = false alors on active le reporting
                oCmd.Parameters[V_INDEX].NumericScale = 0;
                oCmd.Parameters[V_INDEX].Precision = 1;
                V_INDEX++;
                // adExecuteNoRecords tells ADO not to build a recordset for the INSERT.
                oCmd.Execute(out oRecordsAffected, System.Type.Missing,(int)ExecuteOptionEnum.adExecuteNoRecords);
                // The INSERT returns no key, so the new id is learned by looking the row up again.
                // This relies on name and origin, among types 1 to 4, identifying the row just
                // written.
                m_ReportFindWithName(oConn, ref p_oReport);
                m_InsertReportData(p_oLoggedUser, oConn, p_oReport.elmntid, p_oReportData);
                // The commit comes only after every setting row, so a failure at any step leaves
                // neither the header nor part of its settings behind.
                oConn.CommitTrans();
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception ex)
            {
                // The rollback and close run only while the connection is open. If Open itself
                // failed, there is no transaction to undo, and the exception is rethrown as is.
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen) 
                { oConn.RollbackTrans(); oConn.Close(); }
                throw ex;
            }
        }


    }
}

/*
 * Builds and runs a paged, filtered query over bank statement entries, each joined to at most one
 * of its detail lines, and turns every returned row into an OperationTransaction. The request
 * filter is first turned into a string of " AND ..." conditions. Nested SELECTs are then
 * assembled: an entry derived table joined to one detail row, then account and bank columns, then
 * a projection that merges entry and detail values by detail count. That projection is wrapped
 * once in a ROW_NUMBER page query and, when a count is requested, once in a COUNT(*) query, and
 * both share the same filter text. A provider flag switches between Oracle and SQL Server for the
 * session number format, the timestamp casts and the syntax that aggregates interest and charge
 * lists.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using DTSCOMMONPAY;
using UMAPILib;
using ADODB;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        /// <summary>
        /// Returns one page of transactions for the accounts the user may see. p_oLoggedUser
        /// supplies the connection string, language, culture, workgroup and provider type.
        /// p_oParams carries the filter, sort column and order, page number, page size and
        /// bGetCount. p_iCount is written only when bGetCount is true and the count query returns a
        /// row; otherwise it keeps the caller's value. Any failure, including a date filter in the
        /// wrong format, reaches the caller as an exception after the connection has been closed.
        /// </summary>
        public List<OperationTransaction> OperationTransactionList(UMAPIUser p_oLoggedUser, sqlparamstrn p_oParams, ref int p_iCount)
        {
            // Filled in recordset order; it stays empty when the requested page has no rows.
            List<OperationTransaction> result = new List<OperationTransaction>();

            // Created outside the try block so that the catch block can test its state and close
            // it if an error occurs after Open.
            ADODB.Connection conn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            Recordset rs = new Recordset();

            try
            {
                // The currency list is loaded once per call and handed to every row fill below,
                // not once per row. The argument is one of three numeric codes chosen from the
                // user's Lang: "0C" and "0A" each select their own code, and every other value,
                // including null, falls through to the last one.
                DTSCOMMONPAY.SERVEROBRLib.Currency oCurrency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> ccys = oCurrency.GetCcyList(
                    (p_oLoggedUser.Lang == "0C") ? 1036 : ((p_oLoggedUser.Lang == "0A") ? 1034 : 1033));

                // Checks the operator text of the amount filters before it is pasted into SQL. It
                // accepts one or two characters from <, >, = and !, with optional blanks around
                // them. So ">=", " < " and "<>" pass, while "LIKE" or ">=>" fail, and a failure
                // drops the whole amount condition without raising an error.
                Func<string, bool> fIsSqlOperator = v => Regex.IsMatch(v, @"^\s*[<>=!]{1,2}\s*$");
                // Accepts text that parses as a decimal under the invariant culture with
                // NumberStyles.Float. "1250.5", "-3" and "1e3" pass, but "1,250.50" fails because
                // thousands separators are not allowed. The parsed value is used only for the
                // check; the condition below inserts the original text unchanged.
                Func<string, bool> fIsSqlNumber = v => { decimal d; return decimal.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out d); };

                // Collects conditions that are appended after "WHERE IDSTMT IS NOT NULL" in both
                // the page and count queries, so every piece must start with " AND ". The column
                // names are the output aliases of strTransactionQuery (ORIGIN, ENTITY, BANKDESC,
                // TYPE, DESCRIPTION and so on), and ENTRY in the EXISTS subqueries is that outer
                // alias. A null filter field adds nothing, but an empty string still adds its
                // condition.
                string strFilter = "";

                // Text values are embedded as N'...' Unicode literals with each single quote
                // doubled, so a value a'b becomes N'a''b'.
                if (p_oParams.filter.origin != null) strFilter += string.Format(" AND ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.entity != null) strFilter += string.Format(" AND ENTITY = N'{0}'", p_oParams.filter.entity.Replace("'", "''"));
                if (p_oParams.filter.bank != null) strFilter += string.Format(" AND LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));
                // When bMatchExactAccount is set, the account must equal the value; otherwise any
                // account containing it matches, so "123" matches "FR123456".
                if (p_oParams.filter.account != null) strFilter += string.Format(p_oParams.filter.bMatchExactAccount ? " AND LOCALACCOUNTID = N'{0}'" : " AND LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"));
                if (p_oParams.filter.accountcurr != null) strFilter += string.Format(" AND ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));
                // Unlike the exact match on LIBBANK above, this searches by substring in the
                // BANKDESC column, which is computed from m_strBankDesc in the projection.
                if (p_oParams.filter.libbank != null) strFilter += string.Format(" AND BANKDESC LIKE N'%{0}%'", p_oParams.filter.libbank.Replace("'", "''"));
                // "0" keeps debits (AMOUNT < 0). Any other non-null value keeps AMOUNT >= 0, so
                // zero amounts are treated as credits. AMOUNT is already signed by the credit and
                // reversal indicators in the entry query.
                if (p_oParams.filter.creditindicator != null) strFilter += string.Format(" AND AMOUNT {0} 0", p_oParams.filter.creditindicator == "0" ? "<" : ">=");
                if (p_oParams.filter.status != null)
                {
                    // BOOK also admits rows whose STATUS is NULL, so entries without a status
                    // count as booked; any other value must match exactly.
                    if (p_oParams.filter.status == "BOOK") strFilter += " AND (STATUS = N'BOOK' OR STATUS IS NULL)";
                    else strFilter += string.Format(" AND STATUS = N'{0}'", p_oParams.filter.status.Replace("'", "''"));
                }
                // These two switches act only on "0"; any other value, including null, keeps PDNG
                // or INFO rows. The IS NULL branch is needed because STATUS <> N'PDNG' is not true
                // for a NULL status, and those rows would otherwise be dropped as well.
                if (p_oParams.filter.withpendingstatus == "0")
                {
                    strFilter += " AND (STATUS <> N'PDNG' OR STATUS IS NULL)";
                }
                if (p_oParams.filter.withinfostatus == "0")
                {
                    strFilter += " AND (STATUS <> N'INFO' OR STATUS IS NULL)";
                }
                // Trailing zero groups are cut off the type code to form a prefix: "ABCD00000000"
                // becomes ABCD, "ABCDEFGH0000" becomes ABCDEFGH, and any other value is used
                // whole. The prefix is matched against the merged TYPE column or the BTCINTERNE of
                // any detail row. The value must have at least eight characters, otherwise
                // Substring throws.
                if (p_oParams.filter.type != null) strFilter += string.Format(" AND (TYPE LIKE N'{0}%' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, BTCINTERNE AS TYPE FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.TYPE LIKE N'{0}%'))", (p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0, 4) : (p_oParams.filter.type.Substring(8) == "0000" ? p_oParams.filter.type.Substring(0, 8) : p_oParams.filter.type)).Replace("'", "''"));

                // Dates must be in yyyy-MM-dd form, or ParseExact throws FormatException.
                // Schema.SQLDate turns the date into SQL text for the user's workgroup. The from
                // bound is inclusive and the to bound exclusive, so the to value names the first
                // day that is no longer included.
                if (p_oParams.filter.searchbookingdatefrom != null) strFilter += string.Format(" AND BOOKINGDATETIME >= {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchbookingdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchbookingdateto != null) strFilter += string.Format(" AND BOOKINGDATETIME < {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchbookingdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

                // The same inclusive-from, exclusive-to rule, applied to the statement creation
                // time taken from the notification table.
                if (p_oParams.filter.searchcreationdatefrom != null) strFilter += string.Format(" AND CREATIONDATETIME >= {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchcreationdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchcreationdateto != null) strFilter += string.Format(" AND CREATIONDATETIME < {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchcreationdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

                // Both the operator and the number must pass the checks above, or the condition is
                // skipped. The placeholders are swapped: {1} is the operator and {0} the value.
                // Two bounds allow a range: amount1 ">=" "100" and amount2 "<" "500" give AMOUNT
                // >= 100 AND AMOUNT < 500.
                if (p_oParams.filter.searchamount1type != null && p_oParams.filter.searchamount1 != null && fIsSqlOperator(p_oParams.filter.searchamount1type) && fIsSqlNumber(p_oParams.filter.searchamount1)) strFilter += string.Format(" AND AMOUNT {1} {0}", p_oParams.filter.searchamount1, p_oParams.filter.searchamount1type);
                if (p_oParams.filter.searchamount2type != null && p_oParams.filter.searchamount2 != null && fIsSqlOperator(p_oParams.filter.searchamount2type) && fIsSqlNumber(p_oParams.filter.searchamount2)) strFilter += string.Format(" AND AMOUNT {1} {0}", p_oParams.filter.searchamount2, p_oParams.filter.searchamount2type);

                // Entry-level reference columns are matched by substring, but detail-row
                // identifiers only by prefix (N'{0}%'). REFERENCE here is the merged column, which
                // for a single-detail entry may already hold the detail reference.
                if (p_oParams.filter.searchreference != null) strFilter += string.Format(" AND (REFERENCE LIKE N'%{0}%' OR PAYMENTINFORMATIONID LIKE N'%{0}%' OR ACCOUNTSERVICERREFERENCE LIKE N'%{0}%' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, ENDTOENDID, INSTRUCTIONID, TRANSACTIONID, ACCOUNTSERVICERREFERENCE FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND (D.ENDTOENDID LIKE N'{0}%' OR D.INSTRUCTIONID LIKE N'{0}%' OR D.TRANSACTIONID LIKE N'{0}%' OR D.ACCOUNTSERVICERREFERENCE LIKE N'{0}%')))", p_oParams.filter.searchreference.Replace("'", "''"));
                // Description search uses a substring match on the merged DESCRIPTION and on
                // ADDITIONALTRANSACTIONINFORMAT, and a prefix match on the three remittance
                // columns of any detail row.
                if (p_oParams.filter.searchdescription != null) strFilter += string.Format(" AND (DESCRIPTION LIKE N'%{0}%' OR ADDITIONALTRANSACTIONINFORMAT LIKE N'%{0}%' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, UNSTRUCTUREDREMITTANCEINFORMAT AS REMITTANCEINFORMATION, STRUCTUREDREMITTANCEINFOREF AS REMITTANCEINFORMATIONREF, REMITTANCEID FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND (D.REMITTANCEINFORMATION LIKE N'{0}%' OR D.REMITTANCEINFORMATIONREF LIKE N'{0}%' OR D.REMITTANCEID LIKE N'{0}%')))", p_oParams.filter.searchdescription.Replace("'", "''"));
                if (p_oParams.filter.searchchecknum != null)
                {
                    // Detail-only searches use EXISTS, so an entry matches when any of its detail
                    // rows contains the text, not only the first detail row joined for display,
                    // and the entry still yields a single row.
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, CHECKNUMBER FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.CHECKNUMBER LIKE N'%{0}%')", p_oParams.filter.searchchecknum.Replace("'", "''"));
                }
                if (p_oParams.filter.searchinstrid != null)
                {
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, INSTRUCTIONID FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.INSTRUCTIONID LIKE N'%{0}%')", p_oParams.filter.searchinstrid.Replace("'", "''"));
                }
                if (p_oParams.filter.searchendid != null)
                {
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, ENDTOENDID FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.ENDTOENDID LIKE N'%{0}%')", p_oParams.filter.searchendid.Replace("'", "''"));
                }
                if (p_oParams.filter.searchtrnid != null)
                {
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, TRANSACTIONID FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.TRANSACTIONID LIKE N'%{0}%')", p_oParams.filter.searchtrnid.Replace("'", "''"));
                }
                if (p_oParams.filter.searchpayinfoid != null)
                {
                    // Payment information id is searched both in the merged entry column and in
                    // PAYMENTINFORMATIONIDENTIFICATI of every detail row, which the derived table
                    // renames.
                    strFilter += string.Format(" AND (PAYMENTINFORMATIONID LIKE N'%{0}%' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, PAYMENTINFORMATIONIDENTIFICATI AS PAYMENTINFORMATIONIDENTIFICAT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.PAYMENTINFORMATIONIDENTIFICAT LIKE N'%{0}%'))", p_oParams.filter.searchpayinfoid.Replace("'", "''"));
                }
                if (p_oParams.filter.searchaccsrvref != null)
                {
                    strFilter += string.Format(" AND (ACCOUNTSERVICERREFERENCE LIKE N'%{0}%' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, ACCOUNTSERVICERREFERENCE FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%'))", p_oParams.filter.searchaccsrvref.Replace("'", "''"));
                }
                if (p_oParams.filter.searchmdteid != null)
                {
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, MANDATEID FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.MANDATEID LIKE N'%{0}%')", p_oParams.filter.searchmdteid.Replace("'", "''"));
                }
                if (p_oParams.filter.searchdebname != null)
                {
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, DEBTORNAME FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.DEBTORNAME LIKE N'%{0}%')", p_oParams.filter.searchdebname.Replace("'", "''"));
                }
                if (p_oParams.filter.searchcredname != null)
                {
                    strFilter += string.Format(" AND EXISTS (SELECT 1 FROM (SELECT IDENTRY, CREDITORNAME FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.CREDITORNAME LIKE N'%{0}%')", p_oParams.filter.searchcredname.Replace("'", "''"));
                }
                // The transaction, instructed and countervalue amount filters use the same checks
                // as the entry amount. A row also matches when any detail row satisfies the
                // comparison, so TRANSACTIONAMOUNT > 1000 keeps a multi-detail entry whose own
                // value is 0 if one of its details holds 1500.
                if (p_oParams.filter.searchtrnamount1type != null && p_oParams.filter.searchtrnamount1 != null && fIsSqlOperator(p_oParams.filter.searchtrnamount1type) && fIsSqlNumber(p_oParams.filter.searchtrnamount1)) strFilter += string.Format(" AND (TRANSACTIONAMOUNT {1} {0} OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, TRANSACTIONAMOUNT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.TRANSACTIONAMOUNT {1} {0}))", p_oParams.filter.searchtrnamount1, p_oParams.filter.searchtrnamount1type);
                if (p_oParams.filter.searchtrnamount2type != null && p_oParams.filter.searchtrnamount2 != null && fIsSqlOperator(p_oParams.filter.searchtrnamount2type) && fIsSqlNumber(p_oParams.filter.searchtrnamount2)) strFilter += string.Format(" AND (TRANSACTIONAMOUNT {1} {0} OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, TRANSACTIONAMOUNT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.TRANSACTIONAMOUNT {1} {0}))", p_oParams.filter.searchtrnamount2, p_oParams.filter.searchtrnamount2type);
                if (p_oParams.filter.searchinstramount1type != null && p_oParams.filter.searchinstramount1 != null && fIsSqlOperator(p_oParams.filter.searchinstramount1type) && fIsSqlNumber(p_oParams.filter.searchinstramount1)) strFilter += string.Format(" AND (INSTRUCTEDAMOUNT {1} {0} OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, INSTRUCTEDAMOUNT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.INSTRUCTEDAMOUNT {1} {0}))", p_oParams.filter.searchinstramount1, p_oParams.filter.searchinstramount1type);
                if (p_oParams.filter.searchinstramount2type != null && p_oParams.filter.searchinstramount2 != null && fIsSqlOperator(p_oParams.filter.searchinstramount2type) && fIsSqlNumber(p_oParams.filter.searchinstramount2)) strFilter += string.Format(" AND (INSTRUCTEDAMOUNT {1} {0} OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, INSTRUCTEDAMOUNT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.INSTRUCTEDAMOUNT {1} {0}))", p_oParams.filter.searchinstramount2, p_oParams.filter.searchinstramount2type);
                if (p_oParams.filter.searchcontramount1type != null && p_oParams.filter.searchcontramount1 != null && fIsSqlOperator(p_oParams.filter.searchcontramount1type) && fIsSqlNumber(p_oParams.filter.searchcontramount1)) strFilter += string.Format(" AND (COUNTERVALUEAMOUNT {1} {0} OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, COUNTERVALUEAMOUNT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.COUNTERVALUEAMOUNT {1} {0}))", p_oParams.filter.searchcontramount1, p_oParams.filter.searchcontramount1type);
                if (p_oParams.filter.searchcontramount2type != null && p_oParams.filter.searchcontramount2 != null && fIsSqlOperator(p_oParams.filter.searchcontramount2type) && fIsSqlNumber(p_oParams.filter.searchcontramount2)) strFilter += string.Format(" AND (COUNTERVALUEAMOUNT {1} {0} OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, COUNTERVALUEAMOUNT FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.COUNTERVALUEAMOUNT {1} {0}))", p_oParams.filter.searchcontramount2, p_oParams.filter.searchcontramount2type);
                // Currency filters require equality on the merged entry column or on any detail
                // row.
                if (p_oParams.filter.searchtrnamountcurr != null) strFilter += string.Format(" AND (TRANSACTIONAMOUNTCURRENCY = N'{0}' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, TRANSACTIONAMOUNTCURRENCY FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.TRANSACTIONAMOUNTCURRENCY = N'{0}'))", p_oParams.filter.searchtrnamountcurr.Replace("'", "''"));
                if (p_oParams.filter.searchinstramountcurr != null) strFilter += string.Format(" AND (INSTRUCTEDAMOUNTCURRENCY = N'{0}' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, INSTRUCTEDAMOUNTCURRENCY FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.INSTRUCTEDAMOUNTCURRENCY = N'{0}'))", p_oParams.filter.searchinstramountcurr.Replace("'", "''"));
                if (p_oParams.filter.searchcontramountcurr != null) strFilter += string.Format(" AND (COUNTERVALUEAMOUNTCURRENCY = N'{0}' OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, COUNTERVALUEAMOUNTCURRENCY FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.COUNTERVALUEAMOUNTCURRENCY = N'{0}'))", p_oParams.filter.searchcontramountcurr.Replace("'", "''"));

                // The connection string comes from the logged user; the user and password
                // arguments are empty.
                conn.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
                cmd.ActiveConnection = conn;

                // The provider flag drives three SQL differences: this session setting, the
                // timestamp casts and the functions that aggregate interest and charges.
                bool bIsOracleConn = p_oLoggedUser.IsOracleConnection();
                object vRecordsAffected;
                object vParameters;
                if (bIsOracleConn)
                {
                    ADODB.Command cmdSession = new ADODB.Command();
                    cmdSession.ActiveConnection = conn;
                    // Sets the Oracle decimal separator to a dot and the group separator to a
                    // space for this session. Decimal text such as 12.5 from the amount filters is
                    // then read with a dot, and TO_NCHAR output in the aggregates uses a dot. It
                    // must run on the same connection before the queries.
                    cmdSession.CommandText = "alter session set NLS_NUMERIC_CHARACTERS = '. '";
                    vParameters = Type.Missing;
                    cmdSession.Execute(out vRecordsAffected, ref vParameters, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }

                // Both timestamp columns are wrapped in a provider-specific expression from
                // m_CastTimeStampFieldToSQLDate and exposed again under their original names, so
                // the date filters above compare against the converted values.
                string strValueDateTime = m_CastTimeStampFieldToSQLDate("VALUEDATETIME", bIsOracleConn);
                string strBookingDateTime = m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", bIsOracleConn);

                // Oracle form of one interest row as text: TYPE~AMOUNT~CURRENCY, with each NULL
                // replaced by _NULL_. AMOUNT is negated when CREDITINDICATOR is 0, so type X,
                // amount 25, indicator 0 and currency EUR give X~-25~EUR. TO_NCHAR with 'TM'
                // prints the shortest text form of the number.
                string strOraInterestFields = "CASE WHEN TYPE IS NULL THEN N'" + _NULL_ + "' ELSE TYPE END || N'~' || CASE WHEN AMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END, 'TM') END || N'~' || CASE WHEN CURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE CURRENCY END";
                // Charge rows extend the interest layout with eight more fields, giving eleven
                // ~-separated values in a fixed order. The SQL Server strings below keep the same
                // order, so both providers return the same text layout.
                string strOraChargesFields = strOraInterestFields +
                    " || N'~' || CASE WHEN TAXRATE IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(TAXRATE, 'TM') END" +
                    " || N'~' || CASE WHEN TAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(TAXAMOUNT, 'TM') END" +
                    " || N'~' || CASE WHEN TAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TAXCURRENCY END" +
                    " || N'~' || CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(TOTALCHGANDTAXAMOUNT, 'TM') END" +
                    " || N'~' || CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TOTALCHGANDTAXCURRENCY END" +
                    " || N'~' || CASE WHEN RATE IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(RATE, 'TM') END" +
                    " || N'~' || CASE WHEN BEARER IS NULL THEN N'" + _NULL_ + "' ELSE BEARER END" +
                    " || N'~' || CASE WHEN TAXID IS NULL THEN N'" + _NULL_ + "' ELSE TAXID END";
                // SQL Server version of the same layout, using + concatenation and CAST to
                // NVARCHAR(30) instead of || and TO_NCHAR.
                string strSqlInterestFields = "CASE WHEN TYPE IS NULL THEN N'" + _NULL_ + "' ELSE TYPE END + N'~' + CASE WHEN AMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END AS NVARCHAR(30)) END + N'~' + CASE WHEN CURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE CURRENCY END";
                string strSqlChargesFields = strSqlInterestFields +
                    " + N'~' + CASE WHEN TAXRATE IS NULL THEN N'" + _NULL_ + "' ELSE CAST(TAXRATE AS NVARCHAR(30)) END" +
                    " + N'~' + CASE WHEN TAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(TAXAMOUNT AS NVARCHAR(30)) END" +
                    " + N'~' + CASE WHEN TAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TAXCURRENCY END" +
                    " + N'~' + CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(TOTALCHGANDTAXAMOUNT AS NVARCHAR(30)) END" +
                    " + N'~' + CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TOTALCHGANDTAXCURRENCY END" +
                    " + N'~' + CASE WHEN RATE IS NULL THEN N'" + _NULL_ + "' ELSE CAST(RATE AS NVARCHAR(30)) END" +
                    " + N'~' + CASE WHEN BEARER IS NULL THEN N'" + _NULL_ + "' ELSE BEARER END" +
                    " + N'~' + CASE WHEN TAXID IS NULL THEN N'" + _NULL_ + "' ELSE TAXID END";

                // Joins all interest or charge rows of an entry into one text column separated by
                // µ. Oracle uses LISTAGG. SQL Server prefixes each row with µ, concatenates the
                // rows through FOR XML PATH('') and removes the first character with STUFF. Two
                // rows A~1~EUR and B~-2~EUR give "µA~1~EURµB~-2~EUR", then "A~1~EURµB~-2~EUR".
                // With no rows, both forms yield NULL.
                string strEntryAggregates = bIsOracleConn
                    ? "(SELECT LISTAGG(" + strOraInterestFields + ", N'µ') FROM DTSACCTNTF_E_INTEREST C WHERE C.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY) AS INTEREST, " +
                      "(SELECT LISTAGG(" + strOraChargesFields + ", N'µ') FROM DTSACCTNTF_E_CHRGS C WHERE C.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY) AS CHRGS "
                    : "(SELECT STUFF((SELECT N'µ' + " + strSqlInterestFields + " FROM DTSACCTNTF_E_INTEREST C WHERE C.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY FOR XML PATH('')), 1, 1, '')) AS INTEREST, " +
                      "(SELECT STUFF((SELECT N'µ' + " + strSqlChargesFields + " FROM DTSACCTNTF_E_CHRGS C WHERE C.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY FOR XML PATH('')), 1, 1, '')) AS CHRGS ";

                // The same aggregation, keyed on IDENTRYDETAILS, for the interest and charges of a
                // detail row. These feed INTEREST_DET and CHRGS_DET, which replace the entry lists
                // only when the entry has at most one detail and its own list is NULL.
                string strDetailAggregates = bIsOracleConn
                    ? "(SELECT LISTAGG(" + strOraInterestFields + ", N'µ') FROM DTSACCTNTF_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS) AS INTEREST_DET, " +
                      "(SELECT LISTAGG(" + strOraChargesFields + ", N'µ') FROM DTSACCTNTF_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS) AS CHRGS_DET "
                    : "(SELECT STUFF((SELECT N'µ' + " + strSqlInterestFields + " FROM DTSACCTNTF_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS INTEREST_DET, " +
                      "(SELECT STUFF((SELECT N'µ' + " + strSqlChargesFields + " FROM DTSACCTNTF_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS CHRGS_DET ";

                // Entry derived table. REFERENCE falls back from REFERENCE to PAYMENTINFORMATIONID
                // to ACCOUNTSERVICERREFERENCE, skipping NULL or empty values. AMOUNT is signed
                // from the indicators: the reversal flag inverts CREDITINDICATOR, and an effective
                // indicator of 0 negates the amount. So credit 1 with reversal 0 stays positive,
                // credit 1 with reversal 1 becomes negative, and credit 0 with reversal 1 stays
                // positive. NBDETAILS counts all detail rows of the entry and later decides how
                // entry and detail values are merged.
                string strEntryQuery = string.Format(
                    "(SELECT IDNTF AS IDSTMT, NOTIFICATIONENTRYID AS STATEMENTENTRYID, IDENTRY, " +
                    "(CASE WHEN REFERENCE IS NULL OR REFERENCE = N'' THEN CASE WHEN PAYMENTINFORMATIONID IS NULL OR PAYMENTINFORMATIONID = N'' THEN ACCOUNTSERVICERREFERENCE ELSE PAYMENTINFORMATIONID END ELSE REFERENCE END) AS REFERENCE, " +
                    "AMOUNT * CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -1 ELSE 1 END AS AMOUNT, " +
                    "CURRENCY, STATUS, " + strBookingDateTime + " AS BOOKINGDATETIME, " + strValueDateTime + " AS VALUEDATETIME, BTCINTERNE, " +
                    "(SELECT COUNT(*) FROM DTSACCTNTF_ENTRYDETAILS D WHERE D.IDENTRY = DTSACCTNTF_ENTRY.IDENTRY) AS NBDETAILS, " +
                    "ADDITIONNALENTRYINFORMATION AS ADDITIONALINFORMATION, NULL AS ADDITIONALTRANSACTIONINFORMAT, REVERSALINDICATOR, " +
                    "BTCDOMAINCODE AS BANKTRANSACTIONCODE, BTCFAMILYCODE AS BANKTRANSACTIONFAMILYCODE, BTCSUBFAMILYCODE AS BANKTRANSACTIONSUBFAMILYCODE, BTCLOCALCODE AS BANKTRANSACTIONLOCALCODE, BTCLOCALCODEISSUER AS BANKTRANSACTIONLOCALCODEISSUER, " +
                    "PAYMENTINFORMATIONID, ACCOUNTSERVICERREFERENCE, " +
                    "INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, " +
                    "TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTQUOTATIONDATE, " +
                    "COUNTERVALUEAMOUNT , COUNTERVALUEAMOUNTCURRENCY, COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDAT, " +
                    "PORTFOLIOENTRYDATE, ENTRYCODE, ACCEPTATION, DRAWERREFERENCE, DRAWEEREFERENCE, CREATIONDATE, DUEDATE, SHORTLABELDOMICILIATION, REFERENCE AS REFREJIC, " +
                    strEntryAggregates +
                    "FROM DTSACCTNTF_ENTRY) ENTRY LEFT OUTER JOIN (SELECT IDENTRY AS IDENTRY_DET, IDENTRYDETAILS, " +
                    "(CASE WHEN ENDTOENDID IS NULL OR ENDTOENDID = N'' THEN CASE WHEN INSTRUCTIONID IS NULL OR INSTRUCTIONID = N'' THEN CASE WHEN TRANSACTIONID IS NULL OR TRANSACTIONID = N'' THEN ACCOUNTSERVICERREFERENCE ELSE TRANSACTIONID END ELSE INSTRUCTIONID END ELSE ENDTOENDID END) AS REF_DET, " +
                    "(CASE WHEN UNSTRUCTUREDREMITTANCEINFORMAT IS NULL OR UNSTRUCTUREDREMITTANCEINFORMAT = N'' THEN CASE WHEN STRUCTUREDREMITTANCEINFOREF IS NULL OR STRUCTUREDREMITTANCEINFOREF = N'' THEN REMITTANCEID ELSE STRUCTUREDREMITTANCEINFOREF END ELSE UNSTRUCTUREDREMITTANCEINFORMAT END) AS DESC_DET, " +
                    "ENDTOENDID AS ETEI_DET, INSTRUCTIONID AS II_DET, TRANSACTIONID AS TI_DET, ACCOUNTSERVICERREFERENCE AS ASR_DET, TRANSACTIONAMOUNT AS TA_DET, TRANSACTIONAMOUNTCURRENCY AS TAC_DET, " +
                    "INSTRUCTEDAMOUNT AS IA_DET, INSTRUCTEDAMOUNTCURRENCY AS IAC_DET, COUNTERVALUEAMOUNT AS CVA_DET, COUNTERVALUEAMOUNTCURRENCY AS CVAC_DET, TAXTOTALAMOUNT AS TTA_DET, TAXTOTALCURRENCY AS TTC_DET, " +
                    "BTCINTERNE AS BTCI_DET, UNSTRUCTUREDREMITTANCEINFORMAT AS RI_DET, STRUCTUREDREMITTANCEINFOREF AS RIR_DET, REMITTANCEID AS RID_DET, MESSAGEIDENTIFICATION AS MI_DET, CHECKNUMBER AS CN_DET, MANDATEID AS MAI_DET, " +
                    "BTCDOMAINCODE AS BTC_DET, BTCFAMILYCODE AS BTFC_DET, BTCSUBFAMILYCODE AS BTSFC_DET, BTCLOCALCODE AS BTLC_DET, BTCLOCALCODEISSUER AS BTLCI_DET, PAYMENTINFORMATIONIDENTIFICATI AS PII_DET, " +
                    "INSTRUCTEDAMOUNTSOURCECURRENCY AS IASC_DET, INSTRUCTEDAMOUNTTARGETCURRENCY AS IATC_DET, INSTRUCTEDAMOUNTUNITCURRENCY AS IAUC_DET, INSTRUCTEDAMOUNTEXCHANGERATE AS IAER_DET, INSTRUCTEDAMOUNTEXCHANGECONTRA AS IAEC_DET, INSTRUCTEDAMOUNTQUOTATIONDATE AS IAQD_DET, " +
                    "TRANSACTIONAMOUNTSOURCECURRENC AS TASC_DET, TRANSACTIONAMOUNTTARGETCURRENC AS TATC_DET, TRANSACTIONAMOUNTUNITCURRENCY AS TAUC_DET, TRANSACTIONAMOUNTEXCHANGERATE AS TAER_DET, TRANSACTIONAMOUNTEXCHANGECONTR AS TAEC_DET, TRANSACTIONAMOUNTQUOTATIONDATE AS TAQD_DET, " +
                    "COUNTERVALUEAMOUNTSOURCECURREN AS CVASC_DET, COUNTERVALUEAMOUNTTARGETCURREN AS CVATC_DET, COUNTERVALUEAMOUNTUNITCURRENCY AS CVAUC_DET, COUNTERVALUEAMOUNTEXCHANGERATE AS CVAER_DET, COUNTERVALUEAMOUNTQUOTATIONDAT AS CVAQD_DET, COUNTERVALUEAMOUNTEXCHANGECONT AS CVAEC_DET, " +
                    "AVAILABILITYDATE AS AD_DET, AVAILABILITYNBOFDAYS AS ANOD_DET, DEBTORNAME AS DN_DET, DEBTORADDRESS AS DA_DET, DEBTORID AS DI_DET, DEBTORACCOUNT AS DAC_DET, " +
                    "ULTIMATEDEBTORNAME AS UDN_DET, ULTIMATEDEBTORADDRESS AS UDA_DET, ULTIMATEDEBTORID AS UDI_DET, CREDITORNAME AS CRN_DET, CREDITORADDRESS AS CA_DET, CREDITORID AS CI_DET, CREDITORACCOUNT AS CAC_DET, " +
                    "ULTIMATECREDITORNAME AS UCN_DET, ULTIMATECREDITORADDRESS AS UCA_DET, ULTIMATECREDITORID AS UCI_DET, PURPOSECODE AS PC_DET, INTERBANKSETTLEMENTDATE AS IBSD_DET, TAXBASEAMOUNT AS TBA_DET, TAXBASECURRENCY AS TBC_DET, " +
                    "RETURNINFORMATIONREASONCODE AS RIRC_DET, RETURNINFORMATIONORIGINATORNAM AS RION_DET, RETURNINFORMATIONORIGINATORID AS RIOI_DET, RETURNINFORMATIONREASONCODE2 AS RIRC2_DET, RETURNINFORMATIONADDITIONALINF AS RIAI_DET, RETURNINFORMATIONTRANSINITDATE AS RITID_DET, " +
                    "NEXTREMITTANCEDATE AS NRD_DET, NBREMITTANCES AS NBR_DET, INITIATINGPARTYNAME AS IPN_DET, INITIATINGPARTYADDRESS AS IPA_DET, INITIATINGPARTYCOUNTRY AS IPC_DET, INITIATINGPARTYID AS IPI_DET, " +
                    "DEBTORCOUNTRY AS DC_DET, DEBTORACCOUNTCURRENCY AS DACC_DET, ULTIMATEDEBTORCOUNTRY AS UDC_DET, CREDITORCOUNTRY AS CC_DET, CREDITORACCOUNTCURRENCY AS CACC_DET, ULTIMATECREDITORCOUNTRY AS UCC_DET, " +
                    "DEBTORAGENTBIC AS DAB_DET, CREDITORAGENTBIC AS CAB_DET, STRUCTUREDREMITTANCEINFOCODE AS SRIC_DET, ADDITIONALTRANSACTIONINFORMATI AS ATI_DET, CMC7Z3 AS CMC7Z3_DET, CMC7Z2 AS CMC7Z2_DET, " +
                    "TELEREGLEMENTVALIDATIONDATE AS TRVD_DET, TELEREGLEMENTCPOP AS TRCP_DET, TELEREGLEMENTADHESION AS TRA_DET, TELEREGLEMENTINDBALPAIEMENTS AS TRIBP_DET, TELEREGLEMENTBANKCENTER AS TRBC_DET, " +
                    "CORRECTEDDEBTORACCOUNT AS CDA_DET, SHORTCREDITORNAME AS SCN_DET, CORRECTEDCREDITORACCOUNT AS CCA_DET, " +
                    strDetailAggregates +
                    " FROM DTSACCTNTF_ENTRYDETAILS) D ON D.IDENTRY_DET = ENTRY.IDENTRY AND D.IDENTRYDETAILS = (SELECT MIN(D2.IDENTRYDETAILS) FROM DTSACCTNTF_ENTRYDETAILS D2 WHERE D2.IDENTRY = D.IDENTRY_DET), " +
                    "DTSACCTNTF_NOTIFICATION STMT, DTSPAYCPTE, DTSPAYAGENCE " +
                    "WHERE ENTRY.IDSTMT = STMT.IDNTF AND ENTRY.BTCINTERNE <> N'_NO_MVT_SAGE_' AND (ENTRY.REFERENCE IS NULL OR ENTRY.REFERENCE <> N'_NO_MVT_SAGE_') " +
                    "AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = STMT.LOCALACCOUNTID " +
                    "AND STMT.VPNAME {0} AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3}",
                    m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights);

                // strEntryQuery supplies everything after FROM. Each entry is LEFT JOINed only to
                // its detail row with the lowest IDENTRYDETAILS, so an entry yields one row
                // whether it has zero, one or many details, and entries without details keep NULL
                // detail columns. Statement, account and bank tables are joined in the WHERE
                // clause. Rows whose BTCINTERNE or REFERENCE carries the fixed marker string are
                // left out, and a NULL BTCINTERNE also fails the <> test. The four rights strings
                // follow their columns directly, so each must be a complete condition tail.
                string strAccountQuery = string.Format("SELECT STMT.LOCALACCOUNTID, STMT.ACCOUNTCURRENCY, STMT.VPNAME AS ORIGIN, DTSPAYCPTE.VPNAME AS ENTITY, DTSPAYAGENCE.LIBBANK, STMT.CREATIONDATETIME AS CREATIONDATETIME, ENTRY.*, D.* FROM {0}", strEntryQuery);

                // A single detail line fills the empty entry fields; several detail lines leave the entry as it is
                Func<string, string, string> fDetailOnly = (det, alias) =>
                    "(CASE WHEN NBDETAILS > 1 THEN NULL ELSE " + det + " END) AS " + alias;
                // For a column present on both levels, the entry value wins when there are several
                // details. Otherwise the detail value replaces an entry value that is NULL or
                // equal to the given empty marker, so INSTRUCTEDAMOUNT 0 with one detail holding
                // 150 yields 150. Passing null as the marker, as for dates and the aggregated
                // lists, tests only IS NULL. When there is no detail, the replacement value is
                // itself NULL.
                Func<string, string, string, string> fEntryOrDetail = (col, det, empty) =>
                    "(CASE WHEN NBDETAILS > 1 THEN " + col + " ELSE CASE WHEN " + col + " IS NULL" + (empty == null ? "" : " OR " + col + " = " + empty) + " THEN " + det + " ELSE " + col + " END END) AS " + col;
                // Empty markers: an empty Unicode literal for text columns and 0 for numeric ones.
                const string sEmptyText = "N''";
                const string sZero = "0";

                // Final projection list, joined with commas below. It passes through
                // string.Format, so {0} in the BANKDESC item receives m_strBankDesc, and any other
                // brace in these texts would break the formatting. REFERENCE, DESCRIPTION and TYPE
                // are built inline by the same rule as fEntryOrDetail but under new names. These
                // output aliases are the names that the filter conditions and the ORDER BY are
                // evaluated against.
                string[] aTransactionFields = new string[]
                {
                    "LOCALACCOUNTID", "ACCOUNTCURRENCY", "ORIGIN", "ENTITY", "LIBBANK", "({0} = LIBBANK) AS BANKDESC", "CREATIONDATETIME", "IDSTMT", "STATEMENTENTRYID", "IDENTRY",
                    "(CASE WHEN NBDETAILS > 1 THEN REFERENCE ELSE CASE WHEN REF_DET IS NULL OR REF_DET = N'' THEN REFERENCE ELSE REF_DET END END) AS REFERENCE",
                    "(CASE WHEN NBDETAILS > 1 THEN ADDITIONALINFORMATION ELSE CASE WHEN ADDITIONALINFORMATION IS NULL OR ADDITIONALINFORMATION = N'' THEN DESC_DET ELSE ADDITIONALINFORMATION END END) AS DESCRIPTION",
                    "ADDITIONALTRANSACTIONINFORMAT", "AMOUNT", "CURRENCY", "STATUS", "BOOKINGDATETIME", "VALUEDATETIME",
                    "(CASE WHEN NBDETAILS > 1 THEN BTCINTERNE ELSE CASE WHEN BTCINTERNE IS NULL OR BTCINTERNE = N'' THEN BTCI_DET ELSE BTCINTERNE END END) AS TYPE",
                    "NBDETAILS",
                    fDetailOnly("MI_DET", "MESSAGEIDENTIFICATION"),
                    fDetailOnly("ETEI_DET", "ENDTOENDID"),
                    fDetailOnly("II_DET", "INSTRUCTIONID"),
                    fDetailOnly("TI_DET", "TRANSACTIONID"),
                    fDetailOnly("CN_DET", "CHECKNUMBER"),
                    fDetailOnly("MAI_DET", "MANDATEID"),
                    "REVERSALINDICATOR",
                    fEntryOrDetail("BANKTRANSACTIONCODE", "BTC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONFAMILYCODE", "BTFC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONSUBFAMILYCODE", "BTSFC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONLOCALCODE", "BTLC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONLOCALCODEISSUER", "BTLCI_DET", sEmptyText),
                    fEntryOrDetail("PAYMENTINFORMATIONID", "PII_DET", sEmptyText),
                    fEntryOrDetail("ACCOUNTSERVICERREFERENCE", "ASR_DET", sEmptyText),
                    fEntryOrDetail("INSTRUCTEDAMOUNT", "IA_DET", sZero),
                    fEntryOrDetail("INSTRUCTEDAMOUNTCURRENCY", "IAC_DET", sEmptyText),
                    fEntryOrDetail("INSTRUCTEDAMOUNTSOURCECURRENCY", "IASC_DET", sEmptyText),
                    fEntryOrDetail("INSTRUCTEDAMOUNTTARGETCURRENCY", "IATC_DET", sEmptyText),
                    fEntryOrDetail("INSTRUCTEDAMOUNTUNITCURRENCY", "IAUC_DET", sEmptyText),
                    fEntryOrDetail("INSTRUCTEDAMOUNTEXCHANGERATE", "IAER_DET", sZero),
                    fEntryOrDetail("INSTRUCTEDAMOUNTEXCHANGECONTRA", "IAEC_DET", sEmptyText),
                    fEntryOrDetail("INSTRUCTEDAMOUNTQUOTATIONDATE", "IAQD_DET", null),
                    fEntryOrDetail("TRANSACTIONAMOUNT", "TA_DET", sZero),
                    fEntryOrDetail("TRANSACTIONAMOUNTCURRENCY", "TAC_DET", sEmptyText),
                    fEntryOrDetail("TRANSACTIONAMOUNTSOURCECURRENC", "TASC_DET", sEmptyText),
                    fEntryOrDetail("TRANSACTIONAMOUNTTARGETCURRENC", "TATC_DET", sEmptyText),
                    fDetailOnly("TAUC_DET", "TRANSACTIONAMOUNTUNITCURRENCY"),
                    fEntryOrDetail("TRANSACTIONAMOUNTEXCHANGERATE", "TAER_DET", sZero),
                    fDetailOnly("TAEC_DET", "TRANSACTIONAMOUNTEXCHANGECONT"),
                    fEntryOrDetail("TRANSACTIONAMOUNTQUOTATIONDATE", "TAQD_DET", null),
                    fEntryOrDetail("COUNTERVALUEAMOUNT", "CVA_DET", sZero),
                    fEntryOrDetail("COUNTERVALUEAMOUNTCURRENCY", "CVAC_DET", sEmptyText),
                    fEntryOrDetail("COUNTERVALUEAMOUNTSOURCECURREN", "CVASC_DET", sEmptyText),
                    fEntryOrDetail("COUNTERVALUEAMOUNTTARGETCURREN", "CVATC_DET", sEmptyText),
                    fDetailOnly("CVAUC_DET", "COUNTERVALUEAMOUNTUNITCURRENC"),
                    fEntryOrDetail("COUNTERVALUEAMOUNTEXCHANGERATE", "CVAER_DET", sZero),
                    fDetailOnly("CVAEC_DET", "COUNTERVALUEAMOUNTEXCHANGECON"),
                    fEntryOrDetail("COUNTERVALUEAMOUNTQUOTATIONDAT", "CVAQD_DET", null),
                    fDetailOnly("AD_DET", "AVAILABILITYDATE"),
                    fDetailOnly("ANOD_DET", "AVAILABILITYNBOFDAYS"),
                    fDetailOnly("DN_DET", "DEBTORNAME"),
                    fDetailOnly("DA_DET", "DEBTORADDRESS"),
                    fDetailOnly("DI_DET", "DEBTORID"),
                    fDetailOnly("DAC_DET", "DEBTORACCOUNT"),
                    fDetailOnly("UDN_DET", "ULTIMATEDEBTORNAME"),
                    fDetailOnly("UDA_DET", "ULTIMATEDEBTORADDRESS"),
                    fDetailOnly("UDI_DET", "ULTIMATEDEBTORID"),
                    fDetailOnly("CRN_DET", "CREDITORNAME"),
                    fDetailOnly("CA_DET", "CREDITORADDRESS"),
                    fDetailOnly("CI_DET", "CREDITORID"),
                    fDetailOnly("CAC_DET", "CREDITORACCOUNT"),
                    fDetailOnly("UCN_DET", "ULTIMATECREDITORNAME"),
                    fDetailOnly("UCA_DET", "ULTIMATECREDITORADDRESS"),
                    fDetailOnly("UCI_DET", "ULTIMATECREDITORID"),
                    fDetailOnly("PC_DET", "PURPOSECODE"),
                    fDetailOnly("RI_DET", "REMITTANCEINFORMATION"),
                    fDetailOnly("RIR_DET", "REMITTANCEINFORMATIONREF"),
                    fDetailOnly("RID_DET", "REMITTANCEID"),
                    fDetailOnly("IBSD_DET", "INTERBANKSETTLEMENTDATE"),
                    fDetailOnly("TBA_DET", "TAXBASEAMOUNT"),
                    fDetailOnly("TBC_DET", "TAXBASECURRENCY"),
                    fDetailOnly("TTA_DET", "TAXTOTALAMOUNT"),
                    fDetailOnly("TTC_DET", "TAXTOTALCURRENCY"),
                    fDetailOnly("RIRC_DET", "RETURNINFORMATIONREASONCODE"),
                    fDetailOnly("RION_DET", "RETURNINFORMATIONORIGINATORNAM"),
                    fDetailOnly("RIOI_DET", "RETURNINFORMATIONORIGINATORID"),
                    fDetailOnly("RIRC2_DET", "RETURNINFORMATIONREASONCODE2"),
                    fDetailOnly("RIAI_DET", "RETURNINFORMATIONADDITIONALINF"),
                    fDetailOnly("RITID_DET", "RETURNINFORMATIONTRANSINITDATE"),
                    fDetailOnly("NRD_DET", "NEXTREMITTANCEDATE"),
                    fDetailOnly("NBR_DET", "NBREMITTANCES"),
                    fDetailOnly("IPN_DET", "INITIATINGPARTYNAME"),
                    fDetailOnly("IPA_DET", "INITIATINGPARTYADDRESS"),
                    fDetailOnly("IPC_DET", "INITIATINGPARTYCOUNTRY"),
                    fDetailOnly("IPI_DET", "INITIATINGPARTYID"),
                    fDetailOnly("DC_DET", "DEBTORCOUNTRY"),
                    fDetailOnly("DACC_DET", "DEBTORACCOUNTCURRENCY"),
                    fDetailOnly("UDC_DET", "ULTIMATEDEBTORCOUNTRY"),
                    fDetailOnly("CC_DET", "CREDITORCOUNTRY"),
                    fDetailOnly("CACC_DET", "CREDITORACCOUNTCURRENCY"),
                    fDetailOnly("UCC_DET", "ULTIMATECREDITORCOUNTRY"),
                    fDetailOnly("DAB_DET", "DEBTORAGENTBIC"),
                    fDetailOnly("CAB_DET", "CREDITORAGENTBIC"),
                    fDetailOnly("SRIC_DET", "STRUCTUREDREMITTANCEINFOCODE"),
                    fDetailOnly("ATI_DET", "ADDITIONALTRANSACTIONINFORMATI"),
                    fDetailOnly("CMC7Z3_DET", "CMC7Z3"),
                    fDetailOnly("CMC7Z2_DET", "CMC7Z2"),
                    fDetailOnly("TRVD_DET", "TELEREGLEMENTVALIDATIONDATE"),
                    fDetailOnly("TRCP_DET", "TELEREGLEMENTCPOP"),
                    fDetailOnly("TRA_DET", "TELEREGLEMENTADHESION"),
                    fDetailOnly("TRIBP_DET", "TELEREGLEMENTINDBALPAIEMENTS"),
                    fDetailOnly("TRBC_DET", "TELEREGLEMENTBANKCENTER"),
                    fDetailOnly("CDA_DET", "CORRECTEDDEBTORACCOUNT"),
                    fDetailOnly("SCN_DET", "SHORTCREDITORNAME"),
                    fDetailOnly("CCA_DET", "CORRECTEDCREDITORACCOUNT"),
                    "PORTFOLIOENTRYDATE", "ENTRYCODE", "ACCEPTATION", "DRAWERREFERENCE", "DRAWEEREFERENCE", "CREATIONDATE", "DUEDATE", "SHORTLABELDOMICILIATION", "REFREJIC",
                    fEntryOrDetail("INTEREST", "INTEREST_DET", null),
                    fEntryOrDetail("CHRGS", "CHRGS_DET", null)
                };

                // {1} receives strAccountQuery, giving the merged one-row-per-entry result that
                // both the page query and the count query wrap.
                string strTransactionQuery = string.Format("SELECT " + string.Join(", ", aTransactionFields) + "  FROM ({1}) ENTRY", m_strBankDesc, strAccountQuery);

                // Rows are numbered after the filter is applied, in the order given by
                // m_GetTransactionSortedOrder, then cut to one page. currentPage is 1-based: page
                // 3 with pageSize 20 gives rows 41 to 60 inclusive. The IDSTMT test always holds
                // for joined rows and gives the appended AND conditions a place to attach. A page
                // beyond the last row returns an empty list.
                cmd.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, ENTRY.* FROM ({1}) ENTRY WHERE IDSTMT IS NOT NULL {4}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                    m_GetTransactionSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder),
                    strTransactionQuery,
                    (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                    p_oParams.currentPage * p_oParams.pageSize,
                    strFilter);

                // vParameters is passed by ref, so it is reset to Type.Missing before every
                // Execute.
                vParameters = Type.Missing;
                rs = cmd.Execute(out vRecordsAffected, ref vParameters, (int)CommandTypeEnum.adCmdUnspecified);
                while (!rs.EOF)
                {
                    OperationTransaction oTransaction = new OperationTransaction();
                    // Each row is mapped with the user's culture and the currency list loaded at
                    // the start.
                    m_FillOperationTransaction(oTransaction, rs, p_oLoggedUser.GetUserLanguageCulture(), ccys);
                    result.Add(oTransaction);
                    rs.MoveNext();
                }
                // The page recordset is closed before rs is reused for the count query.
                rs.Close();
                cmd = null;

                // The count uses the same projection and filter without ROW_NUMBER or paging, so
                // it gives the total number of matching entries across all pages.
                if (p_oParams.bGetCount)
                {
                    ADODB.Command cmdCount = new ADODB.Command();
                    cmdCount.ActiveConnection = conn;
                    cmdCount.CommandText = string.Format("SELECT COUNT(*) FROM ({0}) ENTRY WHERE IDSTMT IS NOT NULL {1}", strTransactionQuery, strFilter);
                    vParameters = Type.Missing;
                    rs = cmdCount.Execute(out vRecordsAffected, ref vParameters, (int)CommandTypeEnum.adCmdUnspecified);
                    if (!rs.EOF)
                    {
                        // Only the first column of the first row is read; p_iCount is left
                        // unchanged when no row comes back.
                        p_iCount = (int)rs.Fields[0].Value;
                    }
                }

                conn.Close();
                conn = null;
            }
            catch (Exception ex)
            {
                // Closes the connection only if it had been opened, then rethrows so the caller
                // sees the same exception object.
                if (conn != null && conn.State == (int)ObjectStateEnum.adStateOpen) conn.Close();
                throw ex;
            }

            // Holds at most pageSize transactions, in the sorted order of the page query.
            return result;
        }
    }
}

/*
 * Fetches one page of account statement or account report entry details, filtered and sorted, and
 * can also count every matching row. AccountDetailList builds a condition string from the filter,
 * picks the statement or the report tables, and writes a select whose SQL differs for Oracle and
 * SQL Server. It wraps that select in ROW_NUMBER paging and hands each row to m_FillAccountDetail.
 * m_SqlText, m_SqlNumber and m_SqlOperator turn filter values into SQL text before they are
 * spliced into the query. The count query reuses the same FROM/WHERE text, so the count and the
 * pages use the same filters and rights.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using System.Web;
using DTSCOMMONPAY;
using DTSCOMMONPAY.SERVEROBRLib;
using UMAPILib;
using ADODB;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        #region PUBLIC OBJECT EXPOSED METHODS
        
        #region Account Details

        /// <summary>
        /// Returns only the rows of the requested page. p_iCount is written only when bGetCount is
        /// set and the count query returns a row; otherwise the caller's value is left as it was.
        /// </summary>
        public List<ACCTSTMT.AccountDetail> AccountDetailList(UMAPIUser p_oLoggedUser, sqlparamsdet p_oParams, ref int p_iCount)
        {
            List<ACCTSTMT.AccountDetail> lstDetail = new List<ACCTSTMT.AccountDetail>();
            // Declared outside the try so that the catch block can still close it if a later step
            // throws.
            Connection oRootConnection = new Connection();

            try
            {
                Command oRootCommand = new Command();
                Recordset oRootRecordset = new Recordset();
                Currency oCurrency = new Currency();
                // The currency list is loaded once per call and passed to every row fill. The code
                // passed in is 1036 when Lang is "0C", 1034 when it is "0A", and 1033 for any
                // other value.
                List<Ccy> lstCcy = oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 :
                                                        p_oLoggedUser.Lang == "0A" ? 1034 : 1033);
                // Each set filter adds " AND ..." to this string, so it is either empty or starts
                // with AND. It is placed last in strFrom, after the rights conditions. A null
                // filter value adds no condition.
                string strWhere = "";

                if (p_oParams.filter.identry != null)
                    strWhere += string.Format(" AND DETAILS.IDENTRY = {0}", m_SqlNumber(p_oParams.filter.identry));
                // The type must have at least 8 characters, or Substring throws. If the characters
                // from index 4 on are exactly "00000000", only the first 4 are used as a prefix:
                // "ABCD00000000" becomes LIKE N'ABCD%'. Otherwise the first 8 are used:
                // "ABCDEFGH0000" becomes LIKE N'ABCDEFGH%'.
                if (p_oParams.filter.type != null)
                    strWhere += string.Format(" AND DETAILS.TYPE LIKE N'{0}%'", m_SqlText(p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0,4) : p_oParams.filter.type.Substring(0,8)));
                // One search text is matched against four reference columns at once, and any one
                // match keeps the row.
                if (p_oParams.filter.searchreference != null)
                    strWhere += string.Format(" AND (DETAILS.ENDTOENDID LIKE N'%{0}%' OR DETAILS.INSTRUCTIONID LIKE N'%{0}%' OR DETAILS.TRANSACTIONID LIKE N'%{0}%' OR DETAILS.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%')", m_SqlText(p_oParams.filter.searchreference));
                if (p_oParams.filter.searchdescription != null)
                    strWhere += string.Format(" AND (DETAILS.REMITTANCEINFORMATION LIKE N'%{0}%' OR DETAILS.REMITTANCEINFORMATIONREF LIKE N'%{0}%' OR DETAILS.REMITTANCEID LIKE N'%{0}%')", m_SqlText(p_oParams.filter.searchdescription));
                if (p_oParams.filter.searchchecknum != null)
                    strWhere += string.Format(" AND DETAILS.CHECKNUMBER LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchchecknum));
                if (p_oParams.filter.searchinstrid != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTIONID LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchinstrid));
                if (p_oParams.filter.searchendid != null)
                    strWhere += string.Format(" AND DETAILS.ENDTOENDID LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchendid));
                if (p_oParams.filter.searchtrnid != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONID LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchtrnid));
                if (p_oParams.filter.searchpayinfoid != null)
                    strWhere += string.Format(" AND DETAILS.PAYMENTINFORMATIONID LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchpayinfoid));
                if (p_oParams.filter.searchaccsrvref != null)
                    strWhere += string.Format(" AND DETAILS.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchaccsrvref));
                if (p_oParams.filter.searchmdteid != null)
                    strWhere += string.Format(" AND DETAILS.MANDATEID LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchmdteid));
                if (p_oParams.filter.searchdebname != null)
                    strWhere += string.Format(" AND DETAILS.DEBTORNAME LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchdebname));
                if (p_oParams.filter.searchcredname != null)
                    strWhere += string.Format(" AND DETAILS.CREDITORNAME LIKE N'%{0}%'", m_SqlText(p_oParams.filter.searchcredname));
                // Two operator/amount pairs per amount column allow a range. For example, ">="
                // with 100 and "<=" with 500 add TRANSACTIONAMOUNT >= 100 AND TRANSACTIONAMOUNT <=
                // 500. An amount that cannot be parsed becomes NULL, and a comparison with NULL
                // matches no row.
                if (p_oParams.filter.searchtrnamount1type != null && p_oParams.filter.searchtrnamount1 != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchtrnamount1), m_SqlOperator(p_oParams.filter.searchtrnamount1type));
                if (p_oParams.filter.searchtrnamount2type != null && p_oParams.filter.searchtrnamount2 != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchtrnamount2), m_SqlOperator(p_oParams.filter.searchtrnamount2type));
                if (p_oParams.filter.searchinstramount1type != null && p_oParams.filter.searchinstramount1 != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTEDAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchinstramount1), m_SqlOperator(p_oParams.filter.searchinstramount1type));
                if (p_oParams.filter.searchinstramount2type != null && p_oParams.filter.searchinstramount2 != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTEDAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchinstramount2), m_SqlOperator(p_oParams.filter.searchinstramount2type));
                if (p_oParams.filter.searchcontramount1type != null && p_oParams.filter.searchcontramount1 != null)
                    strWhere += string.Format(" AND DETAILS.COUNTERVALUEAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchcontramount1), m_SqlOperator(p_oParams.filter.searchcontramount1type));
                if (p_oParams.filter.searchcontramount2type != null && p_oParams.filter.searchcontramount2 != null)
                    strWhere += string.Format(" AND DETAILS.COUNTERVALUEAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchcontramount2), m_SqlOperator(p_oParams.filter.searchcontramount2type));
                // Currency filters use equality, not LIKE, so the code must match exactly.
                if (p_oParams.filter.searchtrnamountcurr != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONAMOUNTCURRENCY = N'{0}'", m_SqlText(p_oParams.filter.searchtrnamountcurr));
                if (p_oParams.filter.searchinstramountcurr != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTEDAMOUNTCURRENCY = N'{0}'", m_SqlText(p_oParams.filter.searchinstramountcurr));
                if (p_oParams.filter.searchcontramountcurr != null)
                    strWhere += string.Format(" AND DETAILS.COUNTERVALUEAMOUNTCURRENCY = N'{0}'", m_SqlText(p_oParams.filter.searchcontramountcurr));
                // Opened with the user's connection string. All commands below share this
                // connection, which matters for the Oracle session setting.
                oRootConnection.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
                oRootCommand.ActiveConnection = oRootConnection;

                // Decides both the session setup and the SQL dialect used for the interest and
                // charge lists.
                bool bOracle = p_oLoggedUser.IsOracleConnection();
                object oMissing;

                // oracle
                if (bOracle)
                {
                    // numeric decimal separator
                    object rcd1; Command oCommand1 = new Command(); oCommand1.ActiveConnection = oRootConnection;
                    // Session-scoped, so it has to run on this connection before the main query.
                    // It makes the decimal separator a dot and the group separator a space for
                    // number-to-text conversions such as TO_NCHAR in the lists below.
                    oCommand1.CommandText = "alter session set NLS_NUMERIC_CHARACTERS = '. '";
                    oMissing = Type.Missing;
                    oCommand1.Execute(out rcd1, ref oMissing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }

                #region REQUEST
                // Only "0" selects the statement tables; any other value, null included, selects
                // the report tables.
                bool bStatement = p_oParams.filter.intra == "0";
                string strTable = bStatement ? "DTSACCTSTMT" : "DTSACCTRPT";
                // The sign applies only to the interest and charge amounts. For statements,
                // CREDITINDICATOR 0 gives -1 and anything else gives 1. For reports, a reversal
                // flips the indicator first: REVERSALINDICATOR 1 with CREDITINDICATOR 1 gives 0,
                // so -1, and with CREDITINDICATOR 0 gives 1, so +1.
                string strSign = bStatement ? "CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END"
                                            : "CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -1 ELSE 1 END";
                string strInterest, strCharges;

                if (bOracle)
                {
                    // A correlated subquery that folds the entry's interest rows into one string.
                    // LISTAGG joins rows with 'µ' and fields with '~', and a null field becomes
                    // _NULL_ so each field keeps its position. Two rows give
                    // "type~amount~currencyµtype~amount~currency". The trailing comma is there
                    // because the charges column follows.
                    strInterest = "(SELECT LISTAGG(CASE WHEN TYPE IS NULL THEN N'" + _NULL_ + "' ELSE TYPE END" +
                                  " || N'~' || CASE WHEN AMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(AMOUNT * " + strSign + ", 'TM') END" +
                                  " || N'~' || CASE WHEN CURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE CURRENCY END, N'µ')" +
                                  " FROM " + strTable + "_ED_INTEREST C WHERE C.IDENTRYDETAILS = " + strTable + "_ENTRYDETAILS.IDENTRYDETAILS) AS INTEREST, ";
                    // Same layout as the interest list, with eleven fields per charge in this
                    // fixed order: type, signed amount, currency, tax rate, tax amount, tax
                    // currency, total charge and tax amount, its currency, rate, bearer and tax
                    // id. Only the first amount carries the sign.
                    strCharges = "(SELECT LISTAGG(CASE WHEN TYPE IS NULL THEN N'" + _NULL_ + "' ELSE TYPE END" +
                                 " || N'~' || CASE WHEN AMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(AMOUNT * " + strSign + ", 'TM') END" +
                                 " || N'~' || CASE WHEN CURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE CURRENCY END" +
                                 " || N'~' || CASE WHEN TAXRATE IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(TAXRATE, 'TM') END" +
                                 " || N'~' || CASE WHEN TAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(TAXAMOUNT, 'TM') END" +
                                 " || N'~' || CASE WHEN TAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TAXCURRENCY END" +
                                 " || N'~' || CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(TOTALCHGANDTAXAMOUNT, 'TM') END" +
                                 " || N'~' || CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TOTALCHGANDTAXCURRENCY END" +
                                 " || N'~' || CASE WHEN RATE IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(RATE, 'TM') END" +
                                 " || N'~' || CASE WHEN BEARER IS NULL THEN N'" + _NULL_ + "' ELSE BEARER END" +
                                 " || N'~' || CASE WHEN TAXID IS NULL THEN N'" + _NULL_ + "' ELSE TAXID END, N'µ')" +
                                 " FROM " + strTable + "_ED_CHRGS C WHERE C.IDENTRYDETAILS = " + strTable + "_ENTRYDETAILS.IDENTRYDETAILS) AS CHRGS ";
                }
                // mssql
                else
                {
                    // Builds the same string shape without LISTAGG. FOR XML PATH('') concatenates
                    // the rows, each prefixed by 'µ', and STUFF(..., 1, 1, '') removes the leading
                    // separator. Numbers are cast to NVARCHAR(30).
                    strInterest = "(SELECT STUFF((SELECT N'µ' + CASE WHEN TYPE IS NULL THEN N'" + _NULL_ + "' ELSE TYPE END" +
                                  " + N'~' + CASE WHEN AMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(AMOUNT * " + strSign + " AS NVARCHAR(30)) END" +
                                  " + N'~' + CASE WHEN CURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE CURRENCY END" +
                                  " FROM " + strTable + "_ED_INTEREST C WHERE C.IDENTRYDETAILS = " + strTable + "_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS INTEREST, ";
                    strCharges = "(SELECT STUFF((SELECT N'µ' + CASE WHEN TYPE IS NULL THEN N'" + _NULL_ + "' ELSE TYPE END" +
                                 " + N'~' + CASE WHEN AMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(AMOUNT * " + strSign + " AS NVARCHAR(30)) END" +
                                 " + N'~' + CASE WHEN CURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE CURRENCY END" +
                                 " + N'~' + CASE WHEN TAXRATE IS NULL THEN N'" + _NULL_ + "' ELSE CAST(TAXRATE AS NVARCHAR(30)) END" +
                                 " + N'~' + CASE WHEN TAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(TAXAMOUNT AS NVARCHAR(30)) END" +
                                 " + N'~' + CASE WHEN TAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TAXCURRENCY END" +
                                 " + N'~' + CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'" + _NULL_ + "' ELSE CAST(TOTALCHGANDTAXAMOUNT AS NVARCHAR(30)) END" +
                                 " + N'~' + CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'" + _NULL_ + "' ELSE TOTALCHGANDTAXCURRENCY END" +
                                 " + N'~' + CASE WHEN RATE IS NULL THEN N'" + _NULL_ + "' ELSE CAST(RATE AS NVARCHAR(30)) END" +
                                 " + N'~' + CASE WHEN BEARER IS NULL THEN N'" + _NULL_ + "' ELSE BEARER END" +
                                 " + N'~' + CASE WHEN TAXID IS NULL THEN N'" + _NULL_ + "' ELSE TAXID END" +
                                 " FROM " + strTable + "_ED_CHRGS C WHERE C.IDENTRYDETAILS = " + strTable + "_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS CHRGS ";
                }

                // REFERENCE takes the first non-null, non-empty value among EndToEndId,
                // InstructionId, TransactionId and the account servicer reference. For example, an
                // empty ENDTOENDID and INSTRUCTIONID 'X1' give 'X1'. AMOUNT falls back the same
                // way, skipping null or zero. CURRENCY picks its own column by null or empty. The
                // report branch aliases its differently named columns and selects NULL for columns
                // its table lacks, so both branches return the same column names.
                string strSelect = "SELECT IDENTRY, IDENTRYDETAILS, " +
                                   "(CASE WHEN ENDTOENDID IS NULL OR ENDTOENDID = N'' THEN CASE WHEN INSTRUCTIONID IS NULL OR INSTRUCTIONID = N'' THEN CASE WHEN TRANSACTIONID IS NULL OR TRANSACTIONID = N'' THEN ACCOUNTSERVICEREFERENCE ELSE TRANSACTIONID END ELSE INSTRUCTIONID END ELSE ENDTOENDID END) AS REFERENCE, " +
                                   "(CASE WHEN INSTRUCTEDAMOUNT IS NULL OR INSTRUCTEDAMOUNT = 0 THEN CASE WHEN TRANSACTIONAMOUNT IS NULL OR TRANSACTIONAMOUNT = 0 THEN COUNTERVALUEAMOUNT ELSE TRANSACTIONAMOUNT END ELSE INSTRUCTEDAMOUNT END) AS AMOUNT, " +
                                   "(CASE WHEN INSTRUCTEDAMOUNTCURRENCY IS NULL OR INSTRUCTEDAMOUNTCURRENCY = N'' THEN CASE WHEN TRANSACTIONAMOUNTCURRENCY IS NULL OR TRANSACTIONAMOUNTCURRENCY = N'' THEN COUNTERVALUEAMOUNTCURRENCY ELSE TRANSACTIONAMOUNTCURRENCY END ELSE INSTRUCTEDAMOUNTCURRENCY END) AS CURRENCY, " +
                                   "BTCINTERNE AS TYPE, " +
                                   (bStatement
                                    ? "(CASE WHEN REMITTANCEINFORMATION IS NULL OR REMITTANCEINFORMATION = N'' THEN REMITTANCEINFORMATIONREF ELSE REMITTANCEINFORMATION END) AS DESCRIPTION, " +
                                      "ENDTOENDID, INSTRUCTIONID, TRANSACTIONID, ACCOUNTSERVICEREFERENCE AS ACCOUNTSERVICERREFERENCE, TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, COUNTERVALUEAMOUNT, COUNTERVALUEAMOUNTCURRENCY, TAXTOTALAMOUNT, TAXTOTALCURRENCY, " +
                                      "REMITTANCEINFORMATION, REMITTANCEINFORMATIONREF, NULL AS REMITTANCEID, MESSAGEIDENTIFICATION, CHECKNUMBER, MANDATEID, BANKTRANSACTIONCODE, BANKTRANSACTIONFAMILYCODE, BANKTRANSACTIONSUBFAMILYCODE, BANKTRANSACTIONLOCALCODE, BANKTRANSACTIONLOCALCODEISSUER, " +
                                      "PAYMENTINFORMATIONIDENTIFICAT AS PAYMENTINFORMATIONID, INSTRUCTEDAMOUNTSOURCECURRENC AS INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENC AS INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTR AS INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, " +
                                      "TRANSACTIONAMOUNTSOURCECURREN AS TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURREN AS TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTUNITCURRENCY, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTEXCHANGECONT, TRANSACTIONAMOUNTQUOTATIONDAT AS TRANSACTIONAMOUNTQUOTATIONDATE, " +
                                      "COUNTERVALUEAMOUNTSOURCECURRE AS COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURRE AS COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTUNITCURRENC, COUNTERVALUEAMOUNTEXCHANGERAT AS COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDA AS COUNTERVALUEAMOUNTQUOTATIONDAT, COUNTERVALUEAMOUNTEXCHANGECON, " +
                                      "NETOFCHARGES, AVAILABILITYDATE, AVAILABILITYNBOFDAYS, DEBTORNAME, DEBTORADDRESS, DEBTORID, DEBTORCODE, DEBTORACCOUNT, DEBTORACCOUNTID, ULTIMATEDEBTORNAME, " +
                                      (bOracle ? "TO_NCHAR(ULTIMATEDEBTORADDRESS)" : "ULTIMATEDEBTORADDRESS") +
                                      " AS ULTIMATEDEBTORADDRESS, ULTIMATEDEBTORID, ULTIMATEDEBTORCODE, CREDITORNAME, CREDITORADDRESS, CREDITORID, CREDITORCODE, CREDITORACCOUNT, CREDITORACCOUNTID, ULTIMATECREDITORNAME, ULTIMATECREDITORADDRESS, ULTIMATECREDITORANYBIC, ULTIMATECREDITORID, ULTIMATECREDITORCODE, " +
                                      "PURPOSECODE, INTERBANKSETTLEMENTDATE, TAXBASEAMOUNT, TAXBASECURRENCY, RETURNINFORMATIONCODE, RETURNINFORMATIONANYBIC, RETURNINFORMATIONREASONCODE, NATUREOFTHEPAYMENT, DECIMALEXCHANGERATE, EXCHANGERATE, SEQUENCEOFPRESENTATION, "
                                    : "(CASE WHEN UNSTRUCTUREDREMITTANCEINFORMAT IS NULL OR UNSTRUCTUREDREMITTANCEINFORMAT = N'' THEN STRUCTUREDREMITTANCEINFOREF ELSE UNSTRUCTUREDREMITTANCEINFORMAT END) AS DESCRIPTION, " +
                                      "ENDTOENDID, INSTRUCTIONID, TRANSACTIONID, ACCOUNTSERVICEREFERENCE AS ACCOUNTSERVICERREFERENCE, TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, COUNTERVALUEAMOUNT, COUNTERVALUEAMOUNTCURRENCY, TAXTOTALAMOUNT, TAXTOTALCURRENCY, " +
                                      "UNSTRUCTUREDREMITTANCEINFORMAT AS REMITTANCEINFORMATION, STRUCTUREDREMITTANCEINFOREF AS REMITTANCEINFORMATIONREF, REMITTANCEID, MESSAGEIDENTIFICATION, CHECKNUMBER, MANDATEID, BTCDOMAINCODE AS BANKTRANSACTIONCODE, BTCFAMILYCODE AS BANKTRANSACTIONFAMILYCODE, BTCSUBFAMILYCODE AS BANKTRANSACTIONSUBFAMILYCODE, BTCLOCALCODE AS BANKTRANSACTIONLOCALCODE, NULL AS BANKTRANSACTIONLOCALCODEISSUER, " +
                                      "PAYMENTINFORMATIONIDENTIFICATI AS PAYMENTINFORMATIONID, INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, " +
                                      "TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTUNITCURRENCY, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTEXCHANGECONTR AS TRANSACTIONAMOUNTEXCHANGECONT, TRANSACTIONAMOUNTQUOTATIONDATE, " +
                                      "COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTUNITCURRENCY AS COUNTERVALUEAMOUNTUNITCURRENC, COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDAT, COUNTERVALUEAMOUNTEXCHANGECONT AS COUNTERVALUEAMOUNTEXCHANGECON, " +
                                      "NULL AS NETOFCHARGES, AVAILABILITYDATE, AVAILABILITYNBOFDAYS, DEBTORNAME, DEBTORADDRESS, DEBTORID, NULL AS DEBTORCODE, DEBTORACCOUNT, NULL AS DEBTORACCOUNTID, ULTIMATEDEBTORNAME, ULTIMATEDEBTORADDRESS, ULTIMATEDEBTORID, NULL AS ULTIMATEDEBTORCODE, " +
                                      "CREDITORNAME, CREDITORADDRESS, CREDITORID, NULL AS CREDITORCODE, CREDITORACCOUNT, NULL AS CREDITORACCOUNTID, ULTIMATECREDITORNAME, ULTIMATECREDITORADDRESS, NULL AS ULTIMATECREDITORANYBIC, ULTIMATECREDITORID, NULL AS ULTIMATECREDITORCODE, " +
                                      "PURPOSECODE, INTERBANKSETTLEMENTDATE, TAXBASEAMOUNT, TAXBASECURRENCY, NULL AS RETURNINFORMATIONCODE, NULL AS RETURNINFORMATIONANYBIC, RETURNINFORMATIONREASONCODE, NULL AS NATUREOFTHEPAYMENT, NULL AS DECIMALEXCHANGERATE, NULL AS EXCHANGERATE, NULL AS SEQUENCEOFPRESENTATION, ") +
                                   strInterest + strCharges + " FROM " + strTable + "_ENTRYDETAILS";

                // The detail select becomes the derived table DETAILS, joined to the entry, header
                // (IDSTMT or IDRPT key), account and agency tables. The four rights fields are
                // written directly after their column names, so each must hold text that completes
                // that comparison. The filter conditions use DETAILS aliases such as TYPE,
                // ACCOUNTSERVICERREFERENCE and PAYMENTINFORMATIONID. Renaming an alias in
                // strSelect would break those filters.
                string strFrom = string.Format(@"({5}) DETAILS, {6} ENTRY, {7} STMT, DTSPAYCPTE, DTSPAYAGENCE WHERE DETAILS.IDENTRY = ENTRY.IDENTRY AND ENTRY.{8}" +
                                               @" = STMT.{8} AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE" +
                                               @" = STMT.LOCALACCOUNTID AND STMT.VPNAME {0} AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3} {4}",
                                               m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, strWhere, strSelect,
                                               strTable + "_ENTRY", bStatement ? "DTSACCTSTMT_STATEMENT" : "DTSACCTRPT_REPORT", bStatement ? "IDSTMT" : "IDRPT");

                // Numbers the rows in the chosen sort order and keeps the inclusive range
                // (page-1)*size+1 to page*size. For example, page 3 with size 20 keeps rows 41 to
                // 60. Page 0 gives -19 to 0 and returns nothing. Only DETAILS columns plus
                // SQLROWNUM come back.
                oRootCommand.CommandText = string.Format(@"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, DETAILS.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                                                         m_GetDetailSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), strFrom,
                                                         (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);
                #endregion

                object rcd2; oMissing = Type.Missing;
                // The recordset is read forward once, from the first row until EOF.
                oRootRecordset = oRootCommand.Execute(out rcd2, ref oMissing, (int)CommandTypeEnum.adCmdUnspecified);
                while (!oRootRecordset.EOF)
                {
                    ACCTSTMT.AccountDetail oDetail = new ACCTSTMT.AccountDetail();
                    // Each row gets a new AccountDetail filled with the user's culture and the
                    // currency list loaded at the start.
                    m_FillAccountDetail(oDetail, oRootRecordset, p_oLoggedUser.GetUserLanguageCulture(), lstCcy);
                    lstDetail.Add(oDetail);
                    oRootRecordset.MoveNext();
                }
                // Closed before the count query reuses the variable.
                oRootRecordset.Close();
                oRootCommand = null;

                if (p_oParams.bGetCount)
                {
                    Command oCountCommand = new Command();
                    oCountCommand.ActiveConnection = oRootConnection;
                    // Uses the same strFrom as the page query but no row range, so it counts every
                    // row that passes the filters and rights.
                    oCountCommand.CommandText = string.Format(@"SELECT COUNT(*) FROM {0}", strFrom);

                    object rcd3; oMissing = Type.Missing;
                    oRootRecordset = oCountCommand.Execute(out rcd3, ref oMissing, (int)CommandTypeEnum.adCmdUnspecified);
                    if (!oRootRecordset.EOF)
                        p_iCount = (int)oRootRecordset.Fields[0].Value;
                }

                // Setting the reference to null means the catch block no longer tries to close it.
                oRootConnection.Close();
                oRootConnection = null;
            }
            catch (Exception exc)
            {
                // Closes the connection only if it is still open. The exception is then thrown
                // again, so no partial list is returned.
                if (oRootConnection != null && oRootConnection.State == (int)ObjectStateEnum.adStateOpen)
                    oRootConnection.Close();
                throw exc;
            }

            // An empty list when no row falls within the requested page.
            return lstDetail;
        }
        #endregion
        #endregion

        #region SQL values

        /// <summary>
        /// Doubling single quotes keeps the value inside its N'...' literal; for example, O'Neil
        /// becomes O''Neil. % and _ are not escaped, so inside the LIKE patterns above they still
        /// act as wildcards.
        /// </summary>
        private static string m_SqlText(object p_oValue)
        {
            return Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Replace("'", "''");
        }

        /// <summary>
        /// Trims the value and parses it with the invariant culture, allowing only a leading sign
        /// and a decimal point. "12.50" gives "12.50" and "-3" gives "-3". "1,000", "1e3" or any
        /// other text gives the literal NULL, so a comparison with it matches no rows.
        /// </summary>
        private static string m_SqlNumber(object p_oValue)
        {
            decimal dValue;
            string strValue = Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Trim();
            return decimal.TryParse(strValue, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out dValue)
                   ? dValue.ToString(CultureInfo.InvariantCulture) : "NULL";
        }

        private static string m_SqlOperator(object p_oValue)
        {
            string strOperator = Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Trim();
            // Only these seven operators pass, after trimming, so " >= " becomes ">=". Anything
            // else, including an empty string, falls back to "=".
            return new[] { "=", "<", ">", "<=", ">=", "<>", "!=" }.Contains(strOperator) ? strOperator : "=";
        }
        #endregion
    }
}

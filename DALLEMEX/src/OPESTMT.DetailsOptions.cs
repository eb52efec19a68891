/*
 * Reads paged account-statement entry details from SQL Server or Oracle through ADODB, loads and
 * saves per-user option pairs, and starts PDF generation through a formatting runner.
 * OperationDetailList turns the request filter into extra SQL conditions and picks a detail query
 * for the connection's dialect. That query packs each detail's interest and charge child rows into
 * delimited strings. It is wrapped in joins and the rights fragments held by the class, and one
 * page is fetched, plus the total count if asked for. The private helpers quote strings, check
 * numbers and operators before they are inlined into SQL text, and set bits in the work-type flag
 * passed to the runner. Each public method opens its own connection and closes it when it finishes
 * and when it fails after opening.
 */
using ADODB;
using CFFMTMODLib;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using UMAPILib;
using DTSCOMMONPAY;
using DTSCOMMONPAY.SERVEROBRLib;
using System.Diagnostics;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        /// <summary>
        /// Written in place of a null column inside the packed INTEREST and CHRGS strings, so every
        /// item keeps all of its tilde-separated fields in order even when some columns are null.
        /// </summary>
        private static string _NULL_ = "#NULL#";

        //- Statement ---------------------------------------------------------------------------------------
        public List<OperationDetail> OperationDetailList(UMAPIUser p_oLoggedUser, sqlparamsdet p_oParams, ref int p_iCount)
        {
            // The ADODB objects are created before the try so the catch block can still see the
            // connection and close it.
            List<OperationDetail> list = new List<OperationDetail>();
            Connection oCnx = new Connection();
            Command oCmd = new Command();
            Recordset oRst = new Recordset();

            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency currency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // Maps the user's language code to a locale id for the currency list: "0C" gives
                // 1036, "0A" gives 1034, and any other code, null included, gives 1033.
                List<Ccy> lccy = currency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                // Collects optional conditions, each starting with " AND ", so they can follow the
                // fixed join conditions directly; with no filter set it stays empty and adds
                // nothing.
                string wSearch = "";
                // m_SqlNum turns a non-numeric id into the text NULL, which gives "IDENTRY =
                // NULL"; in SQL that comparison is never true, so no rows match.
                if (p_oParams.filter.identry != null) wSearch += string.Format(" AND DETAILS.IDENTRY = {0}", m_SqlNum(p_oParams.filter.identry));
                // A type whose text from index 4 onward is exactly "00000000" is matched on its
                // first 4 characters, any other on its first 8; "ABCD00000000" gives LIKE 'ABCD%',
                // "ABCDEFGH0000" gives LIKE 'ABCDEFGH%'. A value shorter than 8 characters makes
                // Substring throw before the query runs.
                if (p_oParams.filter.type != null) wSearch += string.Format(" AND DETAILS.TYPE LIKE N'{0}%'", m_SqlStr(p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0, 4) : p_oParams.filter.type.Substring(0, 8)));
                // The same search text fills all four {0} slots, so a row matches if any of the
                // four reference columns contains it.
                if (p_oParams.filter.searchreference != null) wSearch += string.Format(" AND (DETAILS.ENDTOENDID LIKE N'%{0}%' OR DETAILS.INSTRUCTIONID LIKE N'%{0}%' OR DETAILS.TRANSACTIONID LIKE N'%{0}%' OR DETAILS.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%')", m_SqlStr(p_oParams.filter.searchreference));
                if (p_oParams.filter.searchdescription != null) wSearch += string.Format(" AND (DETAILS.REMITTANCEINFORMATION LIKE N'%{0}%' OR DETAILS.REMITTANCEINFORMATIONREF LIKE N'%{0}%' OR DETAILS.REMITTANCEID LIKE N'%{0}%')", m_SqlStr(p_oParams.filter.searchdescription));
                if (p_oParams.filter.searchchecknum != null) wSearch += string.Format(" AND DETAILS.CHECKNUMBER LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchchecknum));
                if (p_oParams.filter.searchinstrid != null) wSearch += string.Format(" AND DETAILS.INSTRUCTIONID LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchinstrid));
                if (p_oParams.filter.searchendid != null) wSearch += string.Format(" AND DETAILS.ENDTOENDID LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchendid));
                if (p_oParams.filter.searchtrnid != null) wSearch += string.Format(" AND DETAILS.TRANSACTIONID LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchtrnid));
                if (p_oParams.filter.searchpayinfoid != null) wSearch += string.Format(" AND DETAILS.PAYMENTINFORMATIONID LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchpayinfoid));
                if (p_oParams.filter.searchaccsrvref != null) wSearch += string.Format(" AND DETAILS.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchaccsrvref));
                if (p_oParams.filter.searchmdteid != null) wSearch += string.Format(" AND DETAILS.MANDATEID LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchmdteid));
                if (p_oParams.filter.searchdebname != null) wSearch += string.Format(" AND DETAILS.DEBTORNAME LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchdebname));
                if (p_oParams.filter.searchcredname != null) wSearch += string.Format(" AND DETAILS.CREDITORNAME LIKE N'%{0}%'", m_SqlStr(p_oParams.filter.searchcredname));
                // An amount condition is added only when both the operator and the value are set.
                // Two slots per amount column allow a range, e.g. ">= 100" in slot 1 and "<= 500"
                // in slot 2 give both conditions joined by AND.
                if (p_oParams.filter.searchtrnamount1type != null && p_oParams.filter.searchtrnamount1 != null) wSearch += string.Format(" AND DETAILS.TRANSACTIONAMOUNT {1} {0}", m_SqlNum(p_oParams.filter.searchtrnamount1), m_SqlOperator(p_oParams.filter.searchtrnamount1type));
                if (p_oParams.filter.searchtrnamount2type != null && p_oParams.filter.searchtrnamount2 != null) wSearch += string.Format(" AND DETAILS.TRANSACTIONAMOUNT {1} {0}", m_SqlNum(p_oParams.filter.searchtrnamount2), m_SqlOperator(p_oParams.filter.searchtrnamount2type));
                if (p_oParams.filter.searchinstramount1type != null && p_oParams.filter.searchinstramount1 != null) wSearch += string.Format(" AND DETAILS.INSTRUCTEDAMOUNT {1} {0}", m_SqlNum(p_oParams.filter.searchinstramount1), m_SqlOperator(p_oParams.filter.searchinstramount1type));
                if (p_oParams.filter.searchinstramount2type != null && p_oParams.filter.searchinstramount2 != null) wSearch += string.Format(" AND DETAILS.INSTRUCTEDAMOUNT {1} {0}", m_SqlNum(p_oParams.filter.searchinstramount2), m_SqlOperator(p_oParams.filter.searchinstramount2type));
                if (p_oParams.filter.searchcontramount1type != null && p_oParams.filter.searchcontramount1 != null) wSearch += string.Format(" AND DETAILS.COUNTERVALUEAMOUNT {1} {0}", m_SqlNum(p_oParams.filter.searchcontramount1), m_SqlOperator(p_oParams.filter.searchcontramount1type));
                if (p_oParams.filter.searchcontramount2type != null && p_oParams.filter.searchcontramount2 != null) wSearch += string.Format(" AND DETAILS.COUNTERVALUEAMOUNT {1} {0}", m_SqlNum(p_oParams.filter.searchcontramount2), m_SqlOperator(p_oParams.filter.searchcontramount2type));
                // Currency filters are exact matches, unlike the text searches above, which match
                // anywhere inside the column.
                if (p_oParams.filter.searchtrnamountcurr != null) wSearch += string.Format(" AND DETAILS.TRANSACTIONAMOUNTCURRENCY = N'{0}'", m_SqlStr(p_oParams.filter.searchtrnamountcurr));
                if (p_oParams.filter.searchinstramountcurr != null) wSearch += string.Format(" AND DETAILS.INSTRUCTEDAMOUNTCURRENCY = N'{0}'", m_SqlStr(p_oParams.filter.searchinstramountcurr));
                if (p_oParams.filter.searchcontramountcurr != null) wSearch += string.Format(" AND DETAILS.COUNTERVALUEAMOUNTCURRENCY = N'{0}'", m_SqlStr(p_oParams.filter.searchcontramountcurr));

                // The connection is opened only after all filter text has been built, so a
                // Substring failure above leaves nothing open.
                oCnx.Open(p_oLoggedUser.ActiveConnection);

                oCmd.ActiveConnection = oCnx;

                string wCmdText;

                // For SQL Server, REFERENCE falls back ENDTOENDID, INSTRUCTIONID, TRANSACTIONID,
                // ACCOUNTSERVICERREFERENCE, and AMOUNT and CURRENCY fall back instructed,
                // transaction, countervalue, with empty text or a zero amount counted as missing.
                // FOR XML PATH('') joins the child rows, each prefixed with µ, and STUFF removes
                // the leading µ. Amounts are negated when CREDITINDICATOR is 0, so two interest
                // rows could give "T1~-5.00~EURµT2~3.10~EUR". A detail with no child rows gets
                // null.
                if (!p_oLoggedUser.IsOracleConnection())
                    wCmdText =
                    "SELECT IDENTRY, IDENTRYDETAILS, " +
                    "(CASE WHEN ENDTOENDID IS NULL OR ENDTOENDID = N'' THEN CASE WHEN INSTRUCTIONID IS NULL OR INSTRUCTIONID = N'' THEN CASE WHEN TRANSACTIONID IS NULL OR TRANSACTIONID = N'' THEN ACCOUNTSERVICERREFERENCE ELSE TRANSACTIONID END ELSE INSTRUCTIONID END ELSE ENDTOENDID END) AS REFERENCE, " +
                    "(CASE WHEN INSTRUCTEDAMOUNT IS NULL OR INSTRUCTEDAMOUNT = 0 THEN CASE WHEN TRANSACTIONAMOUNT IS NULL OR TRANSACTIONAMOUNT = 0 THEN COUNTERVALUEAMOUNT ELSE TRANSACTIONAMOUNT END ELSE INSTRUCTEDAMOUNT END) AS AMOUNT, " +
                    "(CASE WHEN INSTRUCTEDAMOUNTCURRENCY IS NULL OR INSTRUCTEDAMOUNTCURRENCY = N'' THEN CASE WHEN TRANSACTIONAMOUNTCURRENCY IS NULL OR TRANSACTIONAMOUNTCURRENCY = N'' THEN COUNTERVALUEAMOUNTCURRENCY ELSE TRANSACTIONAMOUNTCURRENCY END ELSE INSTRUCTEDAMOUNTCURRENCY END) AS CURRENCY, " +
                    "BTCINTERNE AS TYPE, " +
                    "(CASE WHEN UNSTRUCTUREDREMITTANCEINFORMAT IS NULL OR UNSTRUCTUREDREMITTANCEINFORMAT = N'' THEN STRUCTUREDREMITTANCEINFOREF ELSE UNSTRUCTUREDREMITTANCEINFORMAT END) AS DESCRIPTION, " +
                    "ENDTOENDID, INSTRUCTIONID, TRANSACTIONID, ACCOUNTSERVICERREFERENCE, TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, COUNTERVALUEAMOUNT, COUNTERVALUEAMOUNTCURRENCY, TAXTOTALAMOUNT, TAXTOTALCURRENCY, UNSTRUCTUREDREMITTANCEINFORMAT AS REMITTANCEINFORMATION, STRUCTUREDREMITTANCEINFOREF AS REMITTANCEINFORMATIONREF, REMITTANCEID, MESSAGEIDENTIFICATION, CHECKNUMBER, MANDATEID, BTCDOMAINCODE AS BANKTRANSACTIONCODE, BTCFAMILYCODE AS BANKTRANSACTIONFAMILYCODE, BTCSUBFAMILYCODE AS BANKTRANSACTIONSUBFAMILYCODE, BTCLOCALCODE AS BANKTRANSACTIONLOCALCODE, BTCLOCALCODEISSUER AS BANKTRANSACTIONLOCALCODEISSUER, PAYMENTINFORMATIONIDENTIFICATI AS PAYMENTINFORMATIONID, INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTUNITCURRENCY, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTEXCHANGECONTR AS TRANSACTIONAMOUNTEXCHANGECONT, TRANSACTIONAMOUNTQUOTATIONDATE, COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTUNITCURRENCY AS COUNTERVALUEAMOUNTUNITCURRENC, COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDAT, COUNTERVALUEAMOUNTEXCHANGECONT AS COUNTERVALUEAMOUNTEXCHANGECON, AVAILABILITYDATE, AVAILABILITYNBOFDAYS, DEBTORNAME, DEBTORADDRESS, DEBTORID, DEBTORACCOUNT, ULTIMATEDEBTORNAME, ULTIMATEDEBTORADDRESS, ULTIMATEDEBTORID, CREDITORNAME, CREDITORADDRESS, CREDITORID, CREDITORACCOUNT, ULTIMATECREDITORNAME, ULTIMATECREDITORADDRESS, ULTIMATECREDITORID, PURPOSECODE, INTERBANKSETTLEMENTDATE, TAXBASEAMOUNT, TAXBASECURRENCY, RETURNINFORMATIONREASONCODE, RETURNINFORMATIONORIGINATORNAM, RETURNINFORMATIONORIGINATORID, RETURNINFORMATIONREASONCODE2, RETURNINFORMATIONADDITIONALINF, RETURNINFORMATIONTRANSINITDATE, NEXTREMITTANCEDATE, NBREMITTANCES, INITIATINGPARTYNAME, INITIATINGPARTYADDRESS, INITIATINGPARTYCOUNTRY, INITIATINGPARTYID, DEBTORCOUNTRY, DEBTORACCOUNTCURRENCY, ULTIMATEDEBTORCOUNTRY, CREDITORCOUNTRY, CREDITORACCOUNTCURRENCY, ULTIMATECREDITORCOUNTRY, DEBTORAGENTBIC, CREDITORAGENTBIC, STRUCTUREDREMITTANCEINFOCODE, ADDITIONALTRANSACTIONINFORMATI, CMC7Z3, CMC7Z2, TELEREGLEMENTVALIDATIONDATE, TELEREGLEMENTCPOP, TELEREGLEMENTADHESION, TELEREGLEMENTINDBALPAIEMENTS, TELEREGLEMENTBANKCENTER, CORRECTEDDEBTORACCOUNT, SHORTCREDITORNAME, CORRECTEDCREDITORACCOUNT, NULL AS REFREJIC, " +
                        "(SELECT STUFF((SELECT N'µ' + CASE WHEN TYPE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TYPE END + N'~' + CASE WHEN AMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CAST(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END AS NVARCHAR(30)) END + N'~' + CASE WHEN CURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CURRENCY END FROM DTSACCTNTF_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS INTEREST, " +
                        "(SELECT STUFF((SELECT N'µ' + CASE WHEN TYPE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TYPE END + N'~' + CASE WHEN AMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CAST(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END AS NVARCHAR(30)) END + N'~' + CASE WHEN CURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CURRENCY END + N'~' + CASE WHEN TAXRATE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CAST(TAXRATE AS NVARCHAR(30)) END + N'~' + CASE WHEN TAXAMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CAST(TAXAMOUNT AS NVARCHAR(30)) END + N'~' + CASE WHEN TAXCURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TAXCURRENCY END + N'~' + CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CAST(TOTALCHGANDTAXAMOUNT AS NVARCHAR(30)) END + N'~' + CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TOTALCHGANDTAXCURRENCY END + N'~' + CASE WHEN RATE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CAST(RATE AS NVARCHAR(30)) END + N'~' + CASE WHEN BEARER IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE BEARER END + N'~' + CASE WHEN TAXID IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TAXID END FROM DTSACCTNTF_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS CHRGS " +
                    "FROM DTSACCTNTF_ENTRYDETAILS";

                else
                {
                    // On Oracle this session setting makes '.' the decimal separator and a space
                    // the group separator. TO_NCHAR(..., 'TM') below then writes numbers with a
                    // dot, like the SQL Server CAST. It runs on the same connection as the later
                    // query, so the setting applies to it.
                    oCmd.CommandText = "alter session set NLS_NUMERIC_CHARACTERS = '. '";
                    oCmd.Execute(out object _, System.Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                    // Same columns and fallbacks as the SQL Server text, but LISTAGG places µ only
                    // between items, so there is no leading separator to strip, and || replaces +.
                    wCmdText =
                    "SELECT IDENTRY, IDENTRYDETAILS, " +
                    "(CASE WHEN ENDTOENDID IS NULL OR ENDTOENDID = N'' THEN CASE WHEN INSTRUCTIONID IS NULL OR INSTRUCTIONID = N'' THEN CASE WHEN TRANSACTIONID IS NULL OR TRANSACTIONID = N'' THEN ACCOUNTSERVICERREFERENCE ELSE TRANSACTIONID END ELSE INSTRUCTIONID END ELSE ENDTOENDID END) AS REFERENCE, "  +
                    "(CASE WHEN INSTRUCTEDAMOUNT IS NULL OR INSTRUCTEDAMOUNT = 0 THEN CASE WHEN TRANSACTIONAMOUNT IS NULL OR TRANSACTIONAMOUNT = 0 THEN COUNTERVALUEAMOUNT ELSE TRANSACTIONAMOUNT END ELSE INSTRUCTEDAMOUNT END) AS AMOUNT, " +
                    "(CASE WHEN INSTRUCTEDAMOUNTCURRENCY IS NULL OR INSTRUCTEDAMOUNTCURRENCY = N'' THEN CASE WHEN TRANSACTIONAMOUNTCURRENCY IS NULL OR TRANSACTIONAMOUNTCURRENCY = N'' THEN COUNTERVALUEAMOUNTCURRENCY ELSE TRANSACTIONAMOUNTCURRENCY END ELSE INSTRUCTEDAMOUNTCURRENCY END) AS CURRENCY, " +
                    "BTCINTERNE AS TYPE, " +
                    "(CASE WHEN UNSTRUCTUREDREMITTANCEINFORMAT IS NULL OR UNSTRUCTUREDREMITTANCEINFORMAT = N'' THEN STRUCTUREDREMITTANCEINFOREF ELSE UNSTRUCTUREDREMITTANCEINFORMAT END) AS DESCRIPTION, " +
                    "ENDTOENDID, INSTRUCTIONID, TRANSACTIONID, ACCOUNTSERVICERREFERENCE, TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, COUNTERVALUEAMOUNT, COUNTERVALUEAMOUNTCURRENCY, TAXTOTALAMOUNT, TAXTOTALCURRENCY, UNSTRUCTUREDREMITTANCEINFORMAT AS REMITTANCEINFORMATION, STRUCTUREDREMITTANCEINFOREF AS REMITTANCEINFORMATIONREF, REMITTANCEID, MESSAGEIDENTIFICATION, CHECKNUMBER, MANDATEID, BTCDOMAINCODE AS BANKTRANSACTIONCODE, BTCFAMILYCODE AS BANKTRANSACTIONFAMILYCODE, BTCSUBFAMILYCODE AS BANKTRANSACTIONSUBFAMILYCODE, BTCLOCALCODE AS BANKTRANSACTIONLOCALCODE, BTCLOCALCODEISSUER AS BANKTRANSACTIONLOCALCODEISSUER, PAYMENTINFORMATIONIDENTIFICATI AS PAYMENTINFORMATIONID, INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTUNITCURRENCY, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTEXCHANGECONTR AS TRANSACTIONAMOUNTEXCHANGECONT, TRANSACTIONAMOUNTQUOTATIONDATE, COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTUNITCURRENCY AS COUNTERVALUEAMOUNTUNITCURRENC, COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDAT, COUNTERVALUEAMOUNTEXCHANGECONT AS COUNTERVALUEAMOUNTEXCHANGECON, AVAILABILITYDATE, AVAILABILITYNBOFDAYS, DEBTORNAME, DEBTORADDRESS, DEBTORID, DEBTORACCOUNT, ULTIMATEDEBTORNAME, ULTIMATEDEBTORADDRESS, ULTIMATEDEBTORID, CREDITORNAME, CREDITORADDRESS, CREDITORID, CREDITORACCOUNT, ULTIMATECREDITORNAME, ULTIMATECREDITORADDRESS, ULTIMATECREDITORID, PURPOSECODE, INTERBANKSETTLEMENTDATE, TAXBASEAMOUNT, TAXBASECURRENCY, RETURNINFORMATIONREASONCODE, RETURNINFORMATIONORIGINATORNAM, RETURNINFORMATIONORIGINATORID, RETURNINFORMATIONREASONCODE2, RETURNINFORMATIONADDITIONALINF, RETURNINFORMATIONTRANSINITDATE, NEXTREMITTANCEDATE, NBREMITTANCES, INITIATINGPARTYNAME, INITIATINGPARTYADDRESS, INITIATINGPARTYCOUNTRY, INITIATINGPARTYID, DEBTORCOUNTRY, DEBTORACCOUNTCURRENCY, ULTIMATEDEBTORCOUNTRY, CREDITORCOUNTRY, CREDITORACCOUNTCURRENCY, ULTIMATECREDITORCOUNTRY, DEBTORAGENTBIC, CREDITORAGENTBIC, STRUCTUREDREMITTANCEINFOCODE, ADDITIONALTRANSACTIONINFORMATI, CMC7Z3, CMC7Z2, TELEREGLEMENTVALIDATIONDATE, TELEREGLEMENTCPOP, TELEREGLEMENTADHESION, TELEREGLEMENTINDBALPAIEMENTS, TELEREGLEMENTBANKCENTER, CORRECTEDDEBTORACCOUNT, SHORTCREDITORNAME, CORRECTEDCREDITORACCOUNT, NULL AS REFREJIC, " +
                    "(SELECT LISTAGG(CASE WHEN TYPE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TYPE END || N'~' || CASE WHEN AMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TO_NCHAR(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END, 'TM') END || N'~' || CASE WHEN CURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CURRENCY END, N'µ') FROM DTSACCTNTF_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS) AS INTEREST, " +
                    "(SELECT LISTAGG(CASE WHEN TYPE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TYPE END || N'~' || CASE WHEN AMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TO_NCHAR(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END, 'TM') END || N'~' || CASE WHEN CURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE CURRENCY END || N'~' || CASE WHEN TAXRATE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TO_NCHAR(TAXRATE, 'TM') END || N'~' || CASE WHEN TAXAMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TO_NCHAR(TAXAMOUNT, 'TM') END || N'~' || CASE WHEN TAXCURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TAXCURRENCY END || N'~' || CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TO_NCHAR(TOTALCHGANDTAXAMOUNT, 'TM') END || N'~' || CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TOTALCHGANDTAXCURRENCY END || N'~' || CASE WHEN RATE IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TO_NCHAR(RATE, 'TM') END || N'~' || CASE WHEN BEARER IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE BEARER END || N'~' || CASE WHEN TAXID IS NULL THEN N'" + OPESTMT._NULL_ + "' ELSE TAXID END, N'µ') FROM DTSACCTNTF_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTNTF_ENTRYDETAILS.IDENTRYDETAILS) AS CHRGS " +
                    "FROM DTSACCTNTF_ENTRYDETAILS";
                }

                // The detail query becomes the derived table DETAILS, joined to entry,
                // notification, account and agency tables. The class's rights fragments are placed
                // right after column names, so each must carry its own operator. The same
                // FROM/WHERE text serves the page query and the count query, so both see the same
                // rows.
                string wFromDetMSQL = string.Format(
                    "({0}) DETAILS, {1} ENTRY, {2} STMT, DTSPAYCPTE, DTSPAYAGENCE " +
                    "WHERE DETAILS.IDENTRY = ENTRY.IDENTRY AND ENTRY.{3} = STMT.{3} AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = STMT.LOCALACCOUNTID AND STMT.VPNAME {4} AND DTSPAYCPTE.VPNAME {5} " +
                    "AND DTSPAYAGENCE.LIBBANK {6} AND DTSPAYCPTE.COMPTE {7} {8}", wCmdText, "DTSACCTNTF_ENTRY", "DTSACCTNTF_NOTIFICATION", "IDNTF", m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, wSearch);

                // Rows are numbered in the order from m_GetDetailSortedOrder and one page is cut
                // from them, with currentPage starting at 1: page 3 with pageSize 20 gives rows 41
                // to 60. Page 0 gives -19 to 0, which matches nothing because ROW_NUMBER starts at
                // 1.
                oCmd.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, DETAILS.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", m_GetDetailSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), wFromDetMSQL, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);
                
                oRst = oCmd.Execute(out _, System.Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while (oRst.EOF == false)
                {
                    OperationDetail opdet = new OperationDetail();
                    // Each row is turned into an OperationDetail using the user's culture and the
                    // currency list loaded at the start.
                    m_FillOperationDetail(opdet, oRst, p_oLoggedUser.GetUserLanguageCulture(), lccy);
                    list.Add(opdet);
                    oRst.MoveNext();
                }
                oRst.Close();

                // The page command is dropped, and the count below gets a fresh Command on the
                // same open connection.
                oCmd = null;

                // The count is run only on request; otherwise p_iCount keeps whatever value the
                // caller passed in.
                if (p_oParams.bGetCount)
                {
                    oCmd = new Command();
                    oCmd.ActiveConnection = oCnx;
                    oCmd.CommandText = String.Format("SELECT COUNT(*) FROM {0}", wFromDetMSQL);

                    oRst = oCmd.Execute(out _, System.Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

                    // If the count query returns no row, p_iCount is also left unchanged.
                    if (!oRst.EOF) p_iCount = (int)oRst.Fields[0].Value;
                } 

                oCnx.Close();
                oCnx = null;
            }
            catch (System.Exception e)
            {
                // Closes the connection only if it is still open, then passes the exception on to
                // the caller.
                if (oCnx != null && (oCnx.State == (int)ObjectStateEnum.adStateOpen)) oCnx.Close();
                throw e;
            }
            // The list may be empty when no row falls in the requested page.
            return list;
        }

        //- Options ---------------------------------------------------------------
        public void OperationOptionsGet(UMAPIUser p_oLoggedUser, ref List<OperationOption> options)
        {
            // Created before the try so the catch block can close the connection.
            Connection oCnx = new Connection();
            Command oCmd = new Command();
            Recordset oRst = new Recordset();

            // Because options is a ref parameter, the caller's variable points to this new list at
            // once; if a later step throws, it keeps whatever rows were already added.
            options = new List<OperationOption>();

            try {
                oCnx.Open(p_oLoggedUser.ActiveConnection);

                oCmd.ActiveConnection = oCnx;
                // Loads every preference row for the user; m_SqlStr doubles single quotes in the
                // user code.
                oCmd.CommandText = string.Format( "SELECT OPTNAME, OPTVALUE FROM DTSACCTNTF_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlStr(p_oLoggedUser.Code));

                oRst = oCmd.Execute(out _, System.Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while (!oRst.EOF)
                {
                    OperationOption option = new OperationOption();
                    // Columns are read by position, 0 and 1, matching the order of OPTNAME and
                    // OPTVALUE in the SELECT.
                    option.name = oRst[0];
                    option.value = oRst[1];
                    options.Add(option);
                    oRst.MoveNext();
                }

                oCmd = null;

                oCnx.Close();
                oCnx = null;
            }
            catch (System.Exception e)
            {
                if (oCnx != null && (oCnx.State == (int)ObjectStateEnum.adStateOpen)) oCnx.Close();
                throw e;
            }
        }
        /// <summary>
        /// Replaces the user's whole preference set: it deletes all of the user's rows, then
        /// inserts one row per list item. An empty list just removes them all.
        /// </summary>
        public void OperationOptionsSave(UMAPIUser p_oLoggedUser, List<OperationOption> options)
        {
            Connection oCnx = new Connection();
            Command oCmd = new Command();
            Recordset oRst = new Recordset();

            object wres = System.Type.Missing;
            try
            {
                oCnx.Open(p_oLoggedUser.ActiveConnection);
                // The delete and all inserts run in one transaction, so a failed insert also
                // undoes the delete.
                oCnx.BeginTrans();

                oCmd.ActiveConnection = oCnx;
                oCmd.CommandText = string.Format("DELETE FROM DTSACCTNTF_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlStr(p_oLoggedUser.Code));

                // wres receives the affected-row count, which is not read afterwards.
                oCmd.Execute(out wres, System.Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                for (int i = 0; i < options.Count; i++) {
                    // The user code, option name and value each go through m_SqlStr, so "it's" is
                    // written as 'it''s'.
                    oCmd.CommandText = string.Format("INSERT INTO DTSACCTNTF_USERPREF(USER_CODE, OPTNAME, OPTVALUE) VALUES (N'{0}', N'{1}', N'{2}')", m_SqlStr(p_oLoggedUser.Code), m_SqlStr(options[i].name), m_SqlStr(options[i].value));

                    oCmd.Execute(out wres, System.Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                }

                oCmd = null;

                // Commit happens only after every insert has succeeded.
                oCnx.CommitTrans();
                oCnx.Close();
                oCnx = null;
            }
            catch (System.Exception e)
            {
                // Rollback and close happen only when the connection is open; if Open itself
                // failed there is no transaction to undo.
                if (oCnx != null && (oCnx.State == (int)ObjectStateEnum.adStateOpen))
                {
                    oCnx.RollbackTrans();
                    oCnx.Close();
                }
                throw e;
            }
        }

        //- Misc -------------------------------------------------------------------
        private static string m_SqlStr(object p_oValue)
        {
            // Convert.ToString turns null into an empty string, and each single quote is doubled
            // so the value can sit inside N'...'.
            return Convert.ToString(p_oValue).Replace("'", "''");
        }
        private static string m_SqlNum(object p_oValue)
        {
            // Uses the invariant culture and trims, so a value formatted from a number such as
            // 12.5 keeps its dot.
            string wValue = Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Trim();
            decimal wNumber;
            // Accepts an optional leading sign and one decimal point, with no thousands separators
            // or exponent: "-3" and "12.5" pass, while "1,000", "1e3" and null give NULL. On
            // success it returns the trimmed input text, not the parsed decimal.
            return decimal.TryParse(wValue, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out wNumber) ? wValue : "NULL";
        }
        /// <summary>
        /// The only comparison operators that m_SqlOperator lets into the amount filters.
        /// </summary>
        private static readonly string[] m_SqlOperators = { "=", "<>", "!=", "<", ">", "<=", ">=" };
        private static string m_SqlOperator(object p_oValue)
        {
            string wOperator = Convert.ToString(p_oValue).Trim();
            // The value is trimmed before the lookup, so " >= " is accepted as ">="; anything not
            // in the list, "LIKE" for example, becomes "=".
            return Array.IndexOf(m_SqlOperators, wOperator) >= 0 ? wOperator : "=";
        }
        /// <summary>
        /// Sets or clears one bit of workType. It splits the value into 8 bits, least significant
        /// first, changes bit index, then rebuilds from the most significant bit. Only the low 8
        /// bits survive, and an index outside 0 to 7 makes the BitArray throw. Example: 10 (binary
        /// 1010) with index 1 set to false gives 8.
        /// </summary>
        private void m_UpdateWorkType(ref int workType, int index, bool Value)
        {
            BitArray bits = new BitArray(8);

            // Each pass takes the lowest bit by remainder and shifts right by integer division;
            // after 8 passes, any bits above the eighth have been dropped.
            for (int i = 0; i < 8; i++)
            {
                bits[i] = (workType % 2 == 0) ? false : true;
                workType = workType / 2;
            }
            bits[index] = Value;

            workType = 0;
            // Reads bits[7 - i] so the highest bit comes first; doubling the running total then
            // puts each bit back in its place.
            for (int i = 0; i < 8; i++)
            {
                workType = 2 * workType;
                workType = workType + (bits[7 - i] ? 1 : 0);
            }
        }
        /// <summary>
        /// Builds an IN list of entry or statement ids, then runs a formatting work through
        /// CFFmtRun on a connection to DsnFi to write the output to l_strFilePath. If the work
        /// returns non-zero, its error text and trace are thrown.
        /// </summary>
        public void PublishingPdf(string p_strType, string[] p_listElmnt, string l_strFilePath)
        {
            Connection oCnx = new Connection();
            string wTabWkf = "RDC_EDITION";
            string wMsgType = "";
            string l_strConIni = "";
            string l_strTrace = "";
            string l_strError = "";
            string p_strWhere = "";
            long l_lngRes = 0;

            // An empty selection is rejected before any connection is opened.
            if (p_listElmnt.Length == 0) throw (new System.Exception("Please select at least one element."));

            // For "TRNOPE" the ids select entries; ["5","7"] gives " WHERE
            // DTSACCTNTF_ENTRY.IDENTRY IN (5,7)". A non-numeric id becomes NULL inside the list
            // and matches nothing.
            if (p_strType == "TRNOPE") {
                p_strWhere = " WHERE DTSACCTNTF_ENTRY.IDENTRY IN (";
                for (int i = 0; i < p_listElmnt.Length; i++) {
                    if (i == 0)
                    p_strWhere += m_SqlNum(p_listElmnt[i]);
                    else
                    p_strWhere = p_strWhere + "," + m_SqlNum(p_listElmnt[i]);
                }
                p_strWhere += ")";
                // The message type tells the work which edition to produce, and it is chosen
                // together with the WHERE clause.
                wMsgType = "RELOP_MOVEMENT_EDITION";
            }
            else
            if (p_strType == "STMTOPE")
                {
                    // For "STMTOPE" the same list is built over notification ids. Any other type
                    // throws before anything is opened.
                    p_strWhere = " WHERE DTSACCTNTF_NOTIFICATION.IDNTF IN (";
                    for (int i = 0; i < p_listElmnt.Length; i++)
                    {
                        if (i == 0)
                        p_strWhere += m_SqlNum(p_listElmnt[i]);
                        else
                        p_strWhere = p_strWhere + "," + m_SqlNum(p_listElmnt[i]);
                    }
                    p_strWhere += ")";
                    wMsgType = "RELOP_STATEMENT_EDITION";
                }
            else
                throw (new System.Exception("unknown type."));

            // 's to escape string
            l_strConIni = " \"\" \"P\" \"" + l_strFilePath + "\" \"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + p_strWhere + "\"";

            // The runner gets the argument string l_strConIni built just above: five double-quoted
            // values, namely an empty one, "P", the file path, DsnFi with its double quotes
            // backslash-escaped, and the WHERE clause.
            CFFmtRun oCFFmtRun = new CFFmtRun();
            
            // open a new connection
            oCnx.Open(DsnFi);
            // The try starts after Open, so the finally block only ever deals with a connection
            // that did open; if Open throws, nothing needs closing.
            try
            {
            // The runner uses this connection, so it must stay open until the work and the trace
            // reading are done.
            oCFFmtRun.ActiveConnection = oCnx;

            // Start to trace the work.
            int traceid = oCFFmtRun.FMTConnect("DTS");

            // Modify the default trace mask.
            int Mask = 10;

            // Set the indicator of the work session. 
            int workType = 0;
            // Report
            m_UpdateWorkType(ref workType, 1, false);
            // External transaction
            m_UpdateWorkType(ref workType, 3, false);

            // workType starts at 0, and clearing bits 1 and 3 leaves it at 0, so 0 is what is
            // passed here, with trace mask 10.
            l_lngRes = oCFFmtRun.FMTWorkExecute("DTS", wTabWkf, wMsgType, l_strConIni, "", false, Mask, workType);

            // A non-zero result means the work failed; the error text is read now, while the
            // session is still connected.
            if (l_lngRes != 0)
            {
                oCFFmtRun.FMTGetErrorString(out l_strError, out int lerrnum);
                // Written to the console only when Debug is set; the error is raised further down
                // in any case.
                if (Debug) Console.WriteLine("PublishingPdf Error [" + l_strError + "]");
            }

            // The trace is read whether or not the work succeeded, so a later exception can carry
            // it.
            l_strTrace = oCFFmtRun.FMTReadTraceEx();
            if (Debug) Console.WriteLine("PublishingPdf Trace [" + l_strTrace + "]");

            // Stop the trace session.
            oCFFmtRun.FMTDisconnect(traceid);

            // The error is raised only after the trace is read and the session is closed, so both
            // go into the exception message. The connection opened on DsnFi is closed on every
            // path once it is open.
            if (l_lngRes != 0) 
                throw (new System.Exception("PublishingPdf Error[" + l_strError + "] Trace [" + l_strTrace + "]"));
            }
            finally
            {
                // The State check closes the connection only if it is still open.
                if (oCnx.State == (int)ObjectStateEnum.adStateOpen) oCnx.Close();
            }
        }
    }
}

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using UMAPILib;
using DTSCOMMONPAY.SERVEROBRLib;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        /// <summary>
        /// Returns one page of intraday movements (DTSACCTRPT_ENTRY of the reports) for the logged
        /// user. An entry with a single detail shows the values of that detail where its own are
        /// empty; with several details only its own values are shown. p_iCount is written only
        /// when p_oParams.bGetCount is set.
        /// </summary>
        public List<IntradayTransaction> IntradayTransactionList(UMAPIUser p_oLoggedUser, sqlparamstrn p_oParams, ref int p_iCount)
        {
            List<IntradayTransaction> l_aoTransactions = new List<IntradayTransaction>();
            ADODB.Connection l_oConnection = new ADODB.Connection();
            ADODB.Command l_oCommand = new ADODB.Command();
            ADODB.Recordset l_oRecordset = new ADODB.Recordset();
            try
            {
                Currency l_oCcy = new Currency();
                List<Ccy> l_aoCcyList = l_oCcy.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                // A detail search matches when any detail of the entry matches.
                Func<string, string, string> fDetailSearch = (col, cond) =>
                    string.Format(" AND EXISTS (SELECT 1 FROM DTSACCTRPT_ENTRYDETAILS D WHERE D.IDENTRY = ENTRY.IDENTRY AND D.{0} {1})", col, cond);

                string l_strFilter = "";
                if (p_oParams.filter.idstmt != null) l_strFilter += string.Format(" AND IDSTMT = {0}", m_SqlNumber(p_oParams.filter.idstmt));
                if (p_oParams.filter.origin != null) l_strFilter += string.Format(" AND ORIGIN = N'{0}'", m_SqlQuote(p_oParams.filter.origin));
                if (p_oParams.filter.entity != null) l_strFilter += string.Format(" AND ENTITY = N'{0}'", m_SqlQuote(p_oParams.filter.entity));
                if (p_oParams.filter.bank != null) l_strFilter += string.Format(" AND LIBBANK = N'{0}'", m_SqlQuote(p_oParams.filter.bank));
                if (p_oParams.filter.account != null) l_strFilter += string.Format(p_oParams.filter.bMatchExactAccount ? " AND LOCALACCOUNTID = N'{0}'" : " AND LOCALACCOUNTID LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.account));
                if (p_oParams.filter.accountcurr != null) l_strFilter += string.Format(" AND ACCOUNTCURRENCY = N'{0}'", m_SqlQuote(p_oParams.filter.accountcurr));
                if (p_oParams.filter.libbank != null) l_strFilter += string.Format(" AND BANKDESC LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.libbank));
                // "0" keeps the debits, any other value the credits (zero included).
                if (p_oParams.filter.creditindicator != null) l_strFilter += string.Format(" AND AMOUNT {0} 0", p_oParams.filter.creditindicator == "0" ? "<" : ">=");
                // Same prefix rule as the statement movements: a family type ends with 8 zeros.
                if (p_oParams.filter.type != null)
                {
                    string l_strType = m_SqlQuote(p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0, 4) : p_oParams.filter.type.Substring(0, 8));
                    l_strFilter += string.Format(" AND (TYPE LIKE N'{0}%'{1})", l_strType, fDetailSearch("BTCINTERNE", string.Format("LIKE N'{0}%'", l_strType)).Replace(" AND EXISTS", " OR EXISTS"));
                }
                if (p_oParams.filter.searchbookingdatefrom != null) l_strFilter += string.Format(" AND BOOKINGDATETIME >= {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchbookingdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchbookingdateto != null) l_strFilter += string.Format(" AND BOOKINGDATETIME < {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchbookingdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchvaluedatefrom != null) l_strFilter += string.Format(" AND VALUEDATETIME >= {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchvaluedatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchvaluedateto != null) l_strFilter += string.Format(" AND VALUEDATETIME < {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchvaluedateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchamount1type != null && p_oParams.filter.searchamount1 != null) l_strFilter += string.Format(" AND AMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchamount1), m_SqlOperator(p_oParams.filter.searchamount1type));
                if (p_oParams.filter.searchamount2type != null && p_oParams.filter.searchamount2 != null) l_strFilter += string.Format(" AND AMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchamount2), m_SqlOperator(p_oParams.filter.searchamount2type));
                if (p_oParams.filter.searchreference != null) l_strFilter += string.Format(" AND (REFERENCE LIKE N'%{0}%' OR PAYMENTINFORMATIONID LIKE N'%{0}%' OR ACCOUNTSERVICERREFERENCE LIKE N'%{0}%' OR EXISTS (SELECT 1 FROM DTSACCTRPT_ENTRYDETAILS D WHERE D.IDENTRY = ENTRY.IDENTRY AND (D.ENDTOENDID LIKE N'%{0}%' OR D.INSTRUCTIONID LIKE N'%{0}%' OR D.TRANSACTIONID LIKE N'%{0}%' OR D.ACCOUNTSERVICEREFERENCE LIKE N'%{0}%')))", m_SqlQuote(p_oParams.filter.searchreference));
                if (p_oParams.filter.searchdescription != null) l_strFilter += string.Format(" AND (DESCRIPTION LIKE N'%{0}%' OR EXISTS (SELECT 1 FROM DTSACCTRPT_ENTRYDETAILS D WHERE D.IDENTRY = ENTRY.IDENTRY AND (D.UNSTRUCTUREDREMITTANCEINFORMAT LIKE N'%{0}%' OR D.STRUCTUREDREMITTANCEINFOREF LIKE N'%{0}%' OR D.REMITTANCEID LIKE N'%{0}%')))", m_SqlQuote(p_oParams.filter.searchdescription));
                if (p_oParams.filter.searchchecknum != null) l_strFilter += fDetailSearch("CHECKNUMBER", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchchecknum)));
                if (p_oParams.filter.searchinstrid != null) l_strFilter += fDetailSearch("INSTRUCTIONID", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchinstrid)));
                if (p_oParams.filter.searchendid != null) l_strFilter += fDetailSearch("ENDTOENDID", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchendid)));
                if (p_oParams.filter.searchtrnid != null) l_strFilter += fDetailSearch("TRANSACTIONID", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchtrnid)));
                if (p_oParams.filter.searchpayinfoid != null) l_strFilter += string.Format(" AND (PAYMENTINFORMATIONID LIKE N'%{0}%'{1})", m_SqlQuote(p_oParams.filter.searchpayinfoid), fDetailSearch("PAYMENTINFORMATIONIDENTIFICATI", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchpayinfoid))).Replace(" AND EXISTS", " OR EXISTS"));
                if (p_oParams.filter.searchaccsrvref != null) l_strFilter += string.Format(" AND (ACCOUNTSERVICERREFERENCE LIKE N'%{0}%'{1})", m_SqlQuote(p_oParams.filter.searchaccsrvref), fDetailSearch("ACCOUNTSERVICEREFERENCE", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchaccsrvref))).Replace(" AND EXISTS", " OR EXISTS"));
                if (p_oParams.filter.searchmdteid != null) l_strFilter += fDetailSearch("MANDATEID", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchmdteid)));
                if (p_oParams.filter.searchdebname != null) l_strFilter += fDetailSearch("DEBTORNAME", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchdebname)));
                if (p_oParams.filter.searchcredname != null) l_strFilter += fDetailSearch("CREDITORNAME", string.Format("LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchcredname)));
                // An amount or currency matches on the entry or on any of its details.
                string[,] l_astrAmountFilters = new string[,]
                {
                    { "TRANSACTIONAMOUNT", p_oParams.filter.searchtrnamount1type, p_oParams.filter.searchtrnamount1 },
                    { "TRANSACTIONAMOUNT", p_oParams.filter.searchtrnamount2type, p_oParams.filter.searchtrnamount2 },
                    { "INSTRUCTEDAMOUNT", p_oParams.filter.searchinstramount1type, p_oParams.filter.searchinstramount1 },
                    { "INSTRUCTEDAMOUNT", p_oParams.filter.searchinstramount2type, p_oParams.filter.searchinstramount2 },
                    { "COUNTERVALUEAMOUNT", p_oParams.filter.searchcontramount1type, p_oParams.filter.searchcontramount1 },
                    { "COUNTERVALUEAMOUNT", p_oParams.filter.searchcontramount2type, p_oParams.filter.searchcontramount2 }
                };
                for (int i = 0; i < l_astrAmountFilters.GetLength(0); i++)
                {
                    if (l_astrAmountFilters[i, 1] != null && l_astrAmountFilters[i, 2] != null)
                    {
                        string l_strCond = string.Format("{0} {1}", m_SqlOperator(l_astrAmountFilters[i, 1]), m_SqlNumber(l_astrAmountFilters[i, 2]));
                        l_strFilter += string.Format(" AND ({0} {1}{2})", l_astrAmountFilters[i, 0], l_strCond, fDetailSearch(l_astrAmountFilters[i, 0], l_strCond).Replace(" AND EXISTS", " OR EXISTS"));
                    }
                }
                string[,] l_astrCurrFilters = new string[,]
                {
                    { "TRANSACTIONAMOUNTCURRENCY", p_oParams.filter.searchtrnamountcurr },
                    { "INSTRUCTEDAMOUNTCURRENCY", p_oParams.filter.searchinstramountcurr },
                    { "COUNTERVALUEAMOUNTCURRENCY", p_oParams.filter.searchcontramountcurr }
                };
                for (int i = 0; i < l_astrCurrFilters.GetLength(0); i++)
                {
                    if (l_astrCurrFilters[i, 1] != null)
                    {
                        string l_strCond = string.Format("= N'{0}'", m_SqlQuote(l_astrCurrFilters[i, 1]));
                        l_strFilter += string.Format(" AND ({0} {1}{2})", l_astrCurrFilters[i, 0], l_strCond, fDetailSearch(l_astrCurrFilters[i, 0], l_strCond).Replace(" AND EXISTS", " OR EXISTS"));
                    }
                }

                l_oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                l_oCommand.ActiveConnection = l_oConnection;
                bool l_bIsOracle = p_oLoggedUser.IsOracleConnection();
                if (l_bIsOracle)
                {
                    // The amounts written by TO_NCHAR(..., 'TM') into CHRGS and INTEREST use '.'.
                    object objOptional = Missing.Value;
                    ADODB.Command l_oCommand2 = new ADODB.Command();
                    l_oCommand2.ActiveConnection = l_oConnection;
                    l_oCommand2.CommandText = "alter session set NLS_NUMERIC_CHARACTERS = '. '";
                    l_oCommand2.Execute(out objOptional, Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                }

                string l_strSign = "CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -1 ELSE 1 END";
                Func<string, string, string> fList = (fields, from) => l_bIsOracle
                    ? "(SELECT LISTAGG(" + string.Join(" || N'~' || ", fields.Split(',')) + ", N'\u00b5') " + from + ")"
                    : "(SELECT STUFF((SELECT N'\u00b5' + " + string.Join(" + N'~' + ", fields.Split(',')) + " " + from + " FOR XML PATH('')), 1, 1, ''))";
                Func<string, string> fText = (col) => "CASE WHEN " + col + " IS NULL THEN N'" + _NULL_ + "' ELSE " + col + " END";
                Func<string, string> fNumber = (expr) => "CASE WHEN " + expr.Split(' ')[0] + " IS NULL THEN N'" + _NULL_ + "' ELSE " + (l_bIsOracle ? "TO_NCHAR(" + expr + ", 'TM')" : "CAST(" + expr + " AS NVARCHAR(30))") + " END";
                string l_strInterestFields = fText("TYPE") + "," + fNumber("AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END") + "," + fText("CURRENCY");
                string l_strChargesFields = l_strInterestFields + "," + fNumber("TAXRATE") + "," + fNumber("TAXAMOUNT") + "," + fText("TAXCURRENCY") + "," + fNumber("TOTALCHGANDTAXAMOUNT") + "," + fText("TOTALCHGANDTAXCURRENCY") + "," + fNumber("RATE") + "," + fText("BEARER") + "," + fText("TAXID");
                string l_strBookingDate = m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", l_bIsOracle);
                string l_strValueDate = m_CastTimeStampFieldToSQLDate("VALUEDATETIME", l_bIsOracle);

                // Entries of the reports, with the first detail of each one (D) and its account.
                string l_strEntryQuery = string.Format(
                    "(SELECT IDRPT AS IDSTMT, REPORTENTRYID AS STATEMENTENTRYID, IDENTRY, " +
                    "(CASE WHEN REFERENCE IS NULL OR REFERENCE = N'' THEN CASE WHEN PAYMENTINFORMATIONID IS NULL OR PAYMENTINFORMATIONID = N'' THEN ACCOUNTSERVICERREFERENCE ELSE PAYMENTINFORMATIONID END ELSE REFERENCE END) AS REFERENCE, " +
                    "AMOUNT * " + l_strSign + " AS AMOUNT, CURRENCY, " + l_strBookingDate + " AS BOOKINGDATETIME, " + l_strValueDate + " AS VALUEDATETIME, BTCINTERNE, " +
                    "(SELECT COUNT(*) FROM DTSACCTRPT_ENTRYDETAILS D WHERE D.IDENTRY = DTSACCTRPT_ENTRY.IDENTRY) AS NBDETAILS, " +
                    "ADDITIONNALENTRYINFORMATION AS ADDITIONALINFORMATION, NULL AS ADDITIONALTRANSACTIONINFORMAT, REVERSALINDICATOR AS RESERVALINDICATOR, NULL AS SUBJECTTOFEES, " +
                    "BTCDOMAINCODE AS BANKTRANSACTIONCODE, BTCFAMILYCODE AS BANKTRANSACTIONFAMILYCODE, BTCSUBFAMILYCODE AS BANKTRANSACTIONSUBFAMILYCODE, BTCLOCALCODE AS BANKTRANSACTIONLOCALCODE, PAYMENTINFORMATIONID, ACCOUNTSERVICERREFERENCE, " +
                    "INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, " +
                    "TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTQUOTATIONDATE, " +
                    "COUNTERVALUEAMOUNT, COUNTERVALUEAMOUNTCURRENCY, COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDAT, " +
                    fList(l_strInterestFields, "FROM DTSACCTRPT_E_INTEREST C WHERE C.IDENTRY = DTSACCTRPT_ENTRY.IDENTRY") + " AS INTEREST, " +
                    fList(l_strChargesFields, "FROM DTSACCTRPT_E_CHRGS C WHERE C.IDENTRY = DTSACCTRPT_ENTRY.IDENTRY") + " AS CHRGS " +
                    "FROM DTSACCTRPT_ENTRY) ENTRY LEFT OUTER JOIN (SELECT IDENTRY AS IDENTRY_DET, IDENTRYDETAILS, " +
                    "(CASE WHEN ENDTOENDID IS NULL OR ENDTOENDID = N'' THEN CASE WHEN INSTRUCTIONID IS NULL OR INSTRUCTIONID = N'' THEN CASE WHEN TRANSACTIONID IS NULL OR TRANSACTIONID = N'' THEN ACCOUNTSERVICEREFERENCE ELSE TRANSACTIONID END ELSE INSTRUCTIONID END ELSE ENDTOENDID END) AS REF_DET, " +
                    "(CASE WHEN UNSTRUCTUREDREMITTANCEINFORMAT IS NULL OR UNSTRUCTUREDREMITTANCEINFORMAT = N'' THEN STRUCTUREDREMITTANCEINFOREF ELSE UNSTRUCTUREDREMITTANCEINFORMAT END) AS DESC_DET, " +
                    "BTCINTERNE AS BTCI_DET, MESSAGEIDENTIFICATION AS MI_DET, ENDTOENDID AS ETEI_DET, INSTRUCTIONID AS II_DET, TRANSACTIONID AS TI_DET, CHECKNUMBER AS CN_DET, MANDATEID AS MAI_DET, ACCOUNTSERVICEREFERENCE AS ASR_DET, " +
                    "BTCDOMAINCODE AS BTC_DET, BTCFAMILYCODE AS BTFC_DET, BTCSUBFAMILYCODE AS BTSFC_DET, BTCLOCALCODE AS BTLC_DET, PAYMENTINFORMATIONIDENTIFICATI AS PII_DET, " +
                    "INSTRUCTEDAMOUNT AS IA_DET, INSTRUCTEDAMOUNTCURRENCY AS IAC_DET, INSTRUCTEDAMOUNTSOURCECURRENCY AS IASC_DET, INSTRUCTEDAMOUNTTARGETCURRENCY AS IATC_DET, INSTRUCTEDAMOUNTUNITCURRENCY AS IAUC_DET, INSTRUCTEDAMOUNTEXCHANGERATE AS IAER_DET, INSTRUCTEDAMOUNTEXCHANGECONTRA AS IAEC_DET, INSTRUCTEDAMOUNTQUOTATIONDATE AS IAQD_DET, " +
                    "TRANSACTIONAMOUNT AS TA_DET, TRANSACTIONAMOUNTCURRENCY AS TAC_DET, TRANSACTIONAMOUNTSOURCECURRENC AS TASC_DET, TRANSACTIONAMOUNTTARGETCURRENC AS TATC_DET, TRANSACTIONAMOUNTUNITCURRENCY AS TAUC_DET, TRANSACTIONAMOUNTEXCHANGERATE AS TAER_DET, TRANSACTIONAMOUNTEXCHANGECONTR AS TAEC_DET, TRANSACTIONAMOUNTQUOTATIONDATE AS TAQD_DET, " +
                    "COUNTERVALUEAMOUNT AS CVA_DET, COUNTERVALUEAMOUNTCURRENCY AS CVAC_DET, COUNTERVALUEAMOUNTSOURCECURREN AS CVASC_DET, COUNTERVALUEAMOUNTTARGETCURREN AS CVATC_DET, COUNTERVALUEAMOUNTUNITCURRENCY AS CVAUC_DET, COUNTERVALUEAMOUNTEXCHANGERATE AS CVAER_DET, COUNTERVALUEAMOUNTEXCHANGECONT AS CVAEC_DET, COUNTERVALUEAMOUNTQUOTATIONDAT AS CVAQD_DET, " +
                    "AVAILABILITYDATE AS AD_DET, AVAILABILITYNBOFDAYS AS ANOD_DET, DEBTORNAME AS DN_DET, DEBTORADDRESS AS DA_DET, DEBTORID AS DI_DET, DEBTORACCOUNT AS DAC_DET, ULTIMATEDEBTORNAME AS UDN_DET, " +
                    (l_bIsOracle ? "TO_NCHAR(ULTIMATEDEBTORADDRESS)" : "ULTIMATEDEBTORADDRESS") + " AS UDA_DET, ULTIMATEDEBTORID AS UDI_DET, CREDITORNAME AS CRN_DET, CREDITORADDRESS AS CA_DET, CREDITORID AS CI_DET, CREDITORACCOUNT AS CAC_DET, " +
                    "ULTIMATECREDITORNAME AS UCN_DET, ULTIMATECREDITORADDRESS AS UCA_DET, ULTIMATECREDITORID AS UCI_DET, PURPOSECODE AS PC_DET, UNSTRUCTUREDREMITTANCEINFORMAT AS RI_DET, STRUCTUREDREMITTANCEINFOREF AS RIR_DET, REMITTANCEID AS RID_DET, INTERBANKSETTLEMENTDATE AS IBSD_DET, " +
                    "TAXBASEAMOUNT AS TBA_DET, TAXBASECURRENCY AS TBC_DET, TAXTOTALAMOUNT AS TTA_DET, TAXTOTALCURRENCY AS TTC_DET, RETURNINFORMATIONREASONCODE AS RIRC_DET, " +
                    fList(l_strInterestFields, "FROM DTSACCTRPT_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTRPT_ENTRYDETAILS.IDENTRYDETAILS") + " AS INTEREST_DET, " +
                    fList(l_strChargesFields, "FROM DTSACCTRPT_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTRPT_ENTRYDETAILS.IDENTRYDETAILS") + " AS CHRGS_DET " +
                    "FROM DTSACCTRPT_ENTRYDETAILS) D ON D.IDENTRY_DET = ENTRY.IDENTRY AND D.IDENTRYDETAILS = (SELECT MIN(D2.IDENTRYDETAILS) FROM DTSACCTRPT_ENTRYDETAILS D2 WHERE D2.IDENTRY = D.IDENTRY_DET), " +
                    "DTSACCTRPT_REPORT STMT, DTSPAYCPTE, DTSPAYAGENCE WHERE ENTRY.IDSTMT = STMT.IDRPT AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = STMT.LOCALACCOUNTID " +
                    "AND STMT.VPNAME {0} AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3}",
                    m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights);
                string l_strAccountQuery = "SELECT STMT.LOCALACCOUNTID, STMT.ACCOUNTCURRENCY, STMT.VPNAME AS ORIGIN, DTSPAYCPTE.VPNAME AS ENTITY, DTSPAYAGENCE.LIBBANK, STMT.CREATIONDATETIME AS CLOSINGDATE, ENTRY.*, D.* FROM " + l_strEntryQuery;

                // One detail fills the empty entry values; several details leave the entry as it is.
                Func<string, string, string> fDetailOnly = (det, alias) =>
                    "(CASE WHEN NBDETAILS > 1 THEN NULL ELSE " + det + " END) AS " + alias;
                Func<string, string, string, string> fEntryOrDetail = (col, det, empty) =>
                    "(CASE WHEN NBDETAILS > 1 THEN " + col + " ELSE CASE WHEN " + col + " IS NULL" + (empty == null ? "" : " OR " + col + " = " + empty) + " THEN " + det + " ELSE " + col + " END END) AS " + col;
                const string sEmptyText = "N''";
                const string sZero = "0";
                string[] l_astrFields = new string[]
                {
                    "LOCALACCOUNTID", "ACCOUNTCURRENCY", "ORIGIN", "ENTITY", "LIBBANK", "(" + m_strBankDesc + " = LIBBANK) AS BANKDESC", "CLOSINGDATE", "IDSTMT", "STATEMENTENTRYID", "IDENTRY",
                    "(CASE WHEN NBDETAILS > 1 THEN REFERENCE ELSE CASE WHEN REF_DET IS NULL OR REF_DET = N'' THEN REFERENCE ELSE REF_DET END END) AS REFERENCE",
                    "(CASE WHEN NBDETAILS > 1 THEN ADDITIONALINFORMATION ELSE CASE WHEN ADDITIONALINFORMATION IS NULL OR ADDITIONALINFORMATION = N'' THEN DESC_DET ELSE ADDITIONALINFORMATION END END) AS DESCRIPTION",
                    "ADDITIONALTRANSACTIONINFORMAT", "AMOUNT", "CURRENCY", "BOOKINGDATETIME", "VALUEDATETIME",
                    "(CASE WHEN NBDETAILS > 1 THEN BTCINTERNE ELSE CASE WHEN BTCINTERNE IS NULL OR BTCINTERNE = N'' THEN BTCI_DET ELSE BTCINTERNE END END) AS TYPE",
                    "NBDETAILS", "RESERVALINDICATOR", "SUBJECTTOFEES",
                    fDetailOnly("MI_DET", "MESSAGEIDENTIFICATION"),
                    fDetailOnly("ETEI_DET", "ENDTOENDID"),
                    fDetailOnly("II_DET", "INSTRUCTIONID"),
                    fDetailOnly("TI_DET", "TRANSACTIONID"),
                    fDetailOnly("CN_DET", "CHECKNUMBER"),
                    fDetailOnly("MAI_DET", "MANDATEID"),
                    fEntryOrDetail("BANKTRANSACTIONCODE", "BTC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONFAMILYCODE", "BTFC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONSUBFAMILYCODE", "BTSFC_DET", sEmptyText),
                    fEntryOrDetail("BANKTRANSACTIONLOCALCODE", "BTLC_DET", sEmptyText),
                    "NULL AS BANKTRANSACTIONLOCALCODEISSUER",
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
                    "NULL AS NETOFCHARGES",
                    fDetailOnly("AD_DET", "AVAILABILITYDATE"),
                    fDetailOnly("ANOD_DET", "AVAILABILITYNBOFDAYS"),
                    fDetailOnly("DN_DET", "DEBTORNAME"),
                    fDetailOnly("DA_DET", "DEBTORADDRESS"),
                    fDetailOnly("DI_DET", "DEBTORID"),
                    "NULL AS DEBTORCODE",
                    fDetailOnly("DAC_DET", "DEBTORACCOUNT"),
                    "NULL AS DEBTORACCOUNTID",
                    fDetailOnly("UDN_DET", "ULTIMATEDEBTORNAME"),
                    fDetailOnly("UDA_DET", "ULTIMATEDEBTORADDRESS"),
                    fDetailOnly("UDI_DET", "ULTIMATEDEBTORID"),
                    "NULL AS ULTIMATEDEBTORCODE",
                    fDetailOnly("CRN_DET", "CREDITORNAME"),
                    fDetailOnly("CA_DET", "CREDITORADDRESS"),
                    fDetailOnly("CI_DET", "CREDITORID"),
                    "NULL AS CREDITORCODE",
                    fDetailOnly("CAC_DET", "CREDITORACCOUNT"),
                    "NULL AS CREDITORACCOUNTID",
                    fDetailOnly("UCN_DET", "ULTIMATECREDITORNAME"),
                    fDetailOnly("UCA_DET", "ULTIMATECREDITORADDRESS"),
                    "NULL AS ULTIMATECREDITORANYBIC",
                    fDetailOnly("UCI_DET", "ULTIMATECREDITORID"),
                    "NULL AS ULTIMATECREDITORCODE",
                    fDetailOnly("PC_DET", "PURPOSECODE"),
                    fDetailOnly("RI_DET", "REMITTANCEINFORMATION"),
                    fDetailOnly("RIR_DET", "REMITTANCEINFORMATIONREF"),
                    fDetailOnly("RID_DET", "REMITTANCEID"),
                    fDetailOnly("IBSD_DET", "INTERBANKSETTLEMENTDATE"),
                    fDetailOnly("TBA_DET", "TAXBASEAMOUNT"),
                    fDetailOnly("TBC_DET", "TAXBASECURRENCY"),
                    fDetailOnly("TTA_DET", "TAXTOTALAMOUNT"),
                    fDetailOnly("TTC_DET", "TAXTOTALCURRENCY"),
                    "NULL AS RETURNINFORMATIONCODE",
                    "NULL AS RETURNINFORMATIONANYBIC",
                    fDetailOnly("RIRC_DET", "RETURNINFORMATIONREASONCODE"),
                    "NULL AS NATUREOFTHEPAYMENT", "NULL AS DECIMALEXCHANGERATE", "NULL AS EXCHANGERATE", "NULL AS SEQUENCEOFPRESENTATION",
                    fEntryOrDetail("INTEREST", "INTEREST_DET", null),
                    fEntryOrDetail("CHRGS", "CHRGS_DET", null)
                };
                string l_strSubQuery = "SELECT " + string.Join(", ", l_astrFields) + " FROM (" + l_strAccountQuery + ") ENTRY";

                l_oCommand.CommandText = string.Format(@"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, ENTRY.* FROM ({1}) ENTRY WHERE IDSTMT IS NOT NULL {4}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", m_GetTransactionSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), l_strSubQuery, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize, l_strFilter);

                object l_oObject;
                object objMissing = Missing.Value;
                l_oRecordset = l_oCommand.Execute(out l_oObject, ref objMissing, -1);
                while (!l_oRecordset.EOF)
                {
                    IntradayTransaction l_oTransaction = new IntradayTransaction();
                    m_FillIntradayTransaction(l_oTransaction, l_oRecordset, p_oLoggedUser.GetUserLanguageCulture(), l_aoCcyList);
                    l_aoTransactions.Add(l_oTransaction);
                    l_oRecordset.MoveNext();
                }
                l_oRecordset.Close();
                l_oCommand = null;

                if (p_oParams.bGetCount)
                {
                    ADODB.Command l_oCmdCount = new ADODB.Command();
                    l_oCmdCount.ActiveConnection = l_oConnection;
                    l_oCmdCount.CommandText = string.Format("SELECT COUNT(*) FROM ({0}) ENTRY WHERE IDSTMT IS NOT NULL {1}", l_strSubQuery, l_strFilter);
                    l_oRecordset = l_oCmdCount.Execute(out l_oObject, ref objMissing, -1);
                    if (!l_oRecordset.EOF) p_iCount = (int)l_oRecordset.Fields[0].Value;
                }

                l_oConnection.Close();
                l_oConnection = null;
            }
            catch (Exception ex)
            {
                if (l_oConnection != null && l_oConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen) l_oConnection.Close();
                throw ex;
            }

            return l_aoTransactions;
        }
    }
}

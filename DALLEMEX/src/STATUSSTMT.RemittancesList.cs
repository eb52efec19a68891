using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using static DALLEMEX.STMTOTHERINFO;

namespace DALLEMEX
{
    public partial class STATUSSTMT
    {
        private static string m_StatusText(object p_oValue)
        {
            return (p_oValue == null || DBNull.Value.Equals(p_oValue)) ? null : Convert.ToString(p_oValue, CultureInfo.InvariantCulture);
        }

        private static int m_StatusInt(object p_oValue)
        {
            return (p_oValue == null || DBNull.Value.Equals(p_oValue)) ? 0 : Convert.ToInt32(p_oValue, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Fills one status file (pain.002 message) from a row of m_GetFileSQL.
        /// </summary>
        private static void m_FillStatusFile(StatusFile p_oStatusFile, Recordset p_oRs, CultureInfo culture)
        {
            p_oStatusFile.idmes = m_StatusText(p_oRs["IDMES"]);
            p_oStatusFile.origin = m_StatusText(p_oRs["VPNAME"]);
            p_oStatusFile.bank = m_StatusText(p_oRs["MESSAGEBIC"]);
            p_oStatusFile.libbank = m_StatusText(p_oRs["BANKDESC"]);
            p_oStatusFile.msgid = m_StatusText(p_oRs["MESSAGEIDENTIFICATION"]);
            p_oStatusFile.status = m_StatusText(p_oRs["GROUPSTATUS"]);
            p_oStatusFile.reference = m_StatusText(p_oRs["ORIGINALMESSAGEIDENTIFICATION"]);
            p_oStatusFile.statusdate = m_OtherInfoDate(p_oRs["CREATIONDATETIME"], culture);
            p_oStatusFile.reffile = m_StatusText(p_oRs["ORIGINALMESSAGENAMEIDENTIFICAT"]);
            p_oStatusFile.refnbtrn = m_StatusInt(p_oRs["ORIGINALNUMBEROFTRANSACTIONS"]);
            p_oStatusFile.statusreasoncode = m_StatusText(p_oRs["REASONCODE"]);
            p_oStatusFile.statusorigin = m_StatusText(DBNull.Value.Equals(p_oRs["ORIGINATORNAME"]) ? p_oRs["ORIGINATORID"] : p_oRs["ORIGINATORNAME"]);
            p_oStatusFile.statusinfos = m_StatusText(p_oRs["ADDITIONALINFORMATION"]);
            p_oStatusFile.nbrem = m_StatusInt(p_oRs["NBREM"]);
            p_oStatusFile.nbtrn = m_StatusInt(p_oRs["NBTRN"]);
        }

        /// <summary>
        /// Fills one transaction status from a row of m_GetTransactionSQL.
        /// </summary>
        private static void m_FillStatusTransaction(StatusTransaction p_oStatusTransaction, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oStatusTransaction.idtrn = m_StatusText(p_oRs["IDTRN"]);
            p_oStatusTransaction.origin = m_StatusText(p_oRs["VPNAME"]);
            p_oStatusTransaction.bank = m_StatusText(p_oRs["MESSAGEBIC"]);
            p_oStatusTransaction.libbank = m_StatusText(p_oRs["BANKDESC"]);
            p_oStatusTransaction.trnid = m_StatusText(p_oRs["TRNID"]);
            p_oStatusTransaction.remid = m_StatusText(p_oRs["ORIGINALPAYMENTINFORMATIONIDEN"]);
            p_oStatusTransaction.description = m_StatusText(DBNull.Value.Equals(p_oRs["REMITTANCEINFORMATIONUNSTRUCTU"]) ? p_oRs["REMITTANCEINFORMATIONSTRUCTURE"] : p_oRs["REMITTANCEINFORMATIONUNSTRUCTU"]);
            p_oStatusTransaction.account = m_StatusText(p_oRs["ACCOUNT"]);
            p_oStatusTransaction.accountowner = m_StatusText(p_oRs["ACCOUNTOWNER"]);
            p_oStatusTransaction.status = m_StatusText(p_oRs["TRANSACTIONSTATUS"]);
            p_oStatusTransaction.statusdate = m_OtherInfoDate(p_oRs["CREATIONDATETIME"], culture);
            p_oStatusTransaction.execdate = m_OtherInfoDate(p_oRs["EXECDATE"], culture);
            p_oStatusTransaction.amount = m_OtherInfoAmount(p_oRs["ORIGINALTRNINSTRUCTEDAMOUNT"], p_oRs["ORIGINALTRNINSTRUCTEDAMOUNTCUR"], culture, l_lstCcy);
            p_oStatusTransaction.idendid = m_StatusText(p_oRs["ORIGINALENDTOENDID"]);
            p_oStatusTransaction.idinstrid = m_StatusText(p_oRs["ORIGINALINSTRUCTIONID"]);
            p_oStatusTransaction.iduetr = m_StatusText(p_oRs["ORIGINALUETR"]);
            p_oStatusTransaction.statusreasoncode = m_StatusText(p_oRs["REASONCODE"]);
            p_oStatusTransaction.statusorigin = m_StatusText(DBNull.Value.Equals(p_oRs["ORIGINATORNAME"]) ? p_oRs["ORIGINATORID"] : p_oRs["ORIGINATORNAME"]);
            p_oStatusTransaction.statusinfos = m_StatusText(p_oRs["ADDITIONALINFORMATION"]);
            p_oStatusTransaction.statusid = m_StatusText(p_oRs["STATUSIDENTIFICATION"]);
            p_oStatusTransaction.amountequiv = m_OtherInfoAmount(p_oRs["ORIGINALTRNEQUIVALENTAMOUNT"], p_oRs["ORIGINALTRNEQUIVALENTAMOUNTCUR"], culture, l_lstCcy);
            p_oStatusTransaction.amountcurrtrn = m_StatusText(p_oRs["ORIGINALTRNCURRENCYOFTRANSFER"]);

            if (p_oStatusTransaction.otherinfos == null)
                p_oStatusTransaction.otherinfos = new OtherInfos();
            OtherInfos l_oInfos = p_oStatusTransaction.otherinfos;
            l_oInfos.accsrvref = m_StatusText(p_oRs["ACCOUNTSERVICERREFERENCE"]);
            l_oInfos.credschid = m_StatusText(p_oRs["CREDITORSCHEMEIDENTIFICATION"]);
            l_oInfos.instrprio = m_StatusText(p_oRs["INSTRUCTIONPRIORITY"]);
            l_oInfos.seqtyp = m_StatusText(p_oRs["SEQUENCETYPE"]);
            l_oInfos.catpurp = m_StatusText(p_oRs["CATEGORYPURPOSE"]);
            l_oInfos.paymeth = m_StatusText(p_oRs["PAYMENTMETHOD"]);
            l_oInfos.mdteid = m_StatusText(p_oRs["MANDATEIDENTIFICATION"]);
            l_oInfos.mdtedatsign = m_OtherInfoDate(p_oRs["MANDATEDATEOFSIGNATURE"], culture);
            l_oInfos.mdtefircolldat = m_OtherInfoDate(p_oRs["MANDATEFIRSTCOLLECTIONDATE"], culture);
            l_oInfos.mdtefincolldat = m_OtherInfoDate(p_oRs["MANDATEFINALCOLLECTIONDATE"], culture);
            l_oInfos.mdtefreq = m_StatusText(p_oRs["MANDATEFREQUENCY"]);
            l_oInfos.mdteamendind = m_StatusText(p_oRs["MANDATEAMENDMENTINDICATOR"]);
            l_oInfos.origmdteid = m_StatusText(p_oRs["ORIGINALMANDATEIDENTIFICATION"]);
            l_oInfos.origcredschid = m_StatusText(p_oRs["ORIGINALCREDITORSCHEMEIDENTIFI"]);
            l_oInfos.origcredagid = m_StatusText(p_oRs["ORIGINALCREDITORAGENTBIC"]);
            l_oInfos.origdebname = m_StatusText(p_oRs["ORIGINALDEBTORNAME"]);
            l_oInfos.origdebiban = m_StatusText(p_oRs["ORIGINALDEBTORIBAN"]);
            l_oInfos.origdebagid = m_StatusText(p_oRs["ORIGINALDEBTORAGENTBIC"]);
            l_oInfos.origfincolldat = m_OtherInfoDate(p_oRs["ORIGINALFINALCOLLECTIONDATE"], culture);
            l_oInfos.origfreq = m_StatusText(p_oRs["ORIGINALFREQUENCY"]);
            l_oInfos.ultdebname = m_StatusText(p_oRs["ULTIMATEDEBTORNAME"]);
            l_oInfos.debname = m_StatusText(p_oRs["DEBTORNAME"]);
            l_oInfos.debiban = m_StatusText(p_oRs["DEBTORIBAN"]);
            l_oInfos.debagid = m_StatusText(p_oRs["DEBTORAGENTBIC"]);
            l_oInfos.ultcredname = m_StatusText(p_oRs["ULTIMATECREDITORNAME"]);
            l_oInfos.credname = m_StatusText(p_oRs["CREDITORNAME"]);
            l_oInfos.crediban = m_StatusText(p_oRs["CREDITORIBAN"]);
            l_oInfos.credagid = m_StatusText(p_oRs["CREDITORAGENTBIC"]);
        }

        private static string m_GetRemittanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            p_sSortedOrder = m_SqlSortOrder(p_sSortedOrder);
            switch ((p_sSortedColumn ?? "BANK").ToUpper())
            {
                case "BANK":
                    return String.Format("MESSAGEBIC {0}, CREATIONDATETIME DESC", p_sSortedOrder);
                case "LIBBANK":
                    return String.Format("BANKDESC {0}", p_sSortedOrder);
                case "ORIGIN":
                    return String.Format("VPNAME {0}", p_sSortedOrder);
                case "REMID":
                    return String.Format("ORIGINALPAYMENTINFORMATIONIDEN {0}", p_sSortedOrder);
                case "ACCOUNT":
                    return String.Format("ACCOUNT {0}", p_sSortedOrder);
                case "ACCOUNTOWNER":
                    return String.Format("ACCOUNTOWNER {0}", p_sSortedOrder);
                case "STATUS":
                    return String.Format("PAYMENTINFORMATIONSTATUS {0}", p_sSortedOrder);
                case "STATUSDATE":
                    return String.Format("CREATIONDATETIME {0}", p_sSortedOrder);
                case "EXECDATE":
                    return String.Format("EXECUTIONDATE {0}", p_sSortedOrder);
                case "AMOUNT":
                    return String.Format("ORIGINALCONTROLSUM {0}", p_sSortedOrder);
                default:
                    if (!p_sSortedColumn.All(c => char.IsLetterOrDigit(c) || c == '_'))
                        p_sSortedColumn = "CREATIONDATETIME";
                    return String.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
            }
        }

        public string m_GetRemittanceSQL(bool p_bOracle)
        {
            string sSubStr = p_bOracle ? "SUBSTR(REM.IBAN, 5, LENGTH(REM.IBAN) - 4)" : "SUBSTRING(REM.IBAN, 5, LEN(REM.IBAN) - 4)";

            return String.Format(
                "SELECT REM.*, MSG.VPNAME, MSG.MESSAGEBIC, " +
                "({0} = MESSAGEBIC) AS BANKDESC, " +
                sSubStr + " AS ACCOUNT, MSG.CREATIONDATETIME, " +
                "(SELECT COUNT(*) FROM DTSACCTSTATUS_TRANSACTIONS TRN WHERE TRN.IDRM = REM.IDRM) AS NBTRN " +
                "FROM DTSACCTSTATUS_REMITTANCE REM, DTSACCTSTATUS_MESSAGE MSG " +
                "WHERE REM.IDMES = MSG.IDMES " +
                "AND VPNAME {1} AND MESSAGEBIC {2}", m_strBankDesc, m_strOriginRights, m_strBankBicRights);
        }

        /// <summary>
        /// Fills one remittance status from a row of m_GetRemittanceSQL; the detailed statuses
        /// (DTSACCTSTATUS_REM_NBSTATUS) are read by the caller.
        /// </summary>
        private static void m_FillStatusRemittance(StatusRemittance p_oStatusRemittance, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oStatusRemittance.idrem = m_StatusText(p_oRs["IDRM"]);
            p_oStatusRemittance.origin = m_StatusText(p_oRs["VPNAME"]);
            p_oStatusRemittance.bank = m_StatusText(p_oRs["MESSAGEBIC"]);
            p_oStatusRemittance.libbank = m_StatusText(p_oRs["BANKDESC"]);
            p_oStatusRemittance.remid = m_StatusText(p_oRs["ORIGINALPAYMENTINFORMATIONIDEN"]);
            p_oStatusRemittance.account = m_StatusText(p_oRs["ACCOUNT"]);
            p_oStatusRemittance.accountowner = m_StatusText(p_oRs["ACCOUNTOWNER"]);
            p_oStatusRemittance.status = m_StatusText(p_oRs["PAYMENTINFORMATIONSTATUS"]);
            p_oStatusRemittance.statusdate = m_OtherInfoDate(p_oRs["CREATIONDATETIME"], culture);
            p_oStatusRemittance.execdate = m_OtherInfoDate(p_oRs["EXECUTIONDATE"], culture);
            p_oStatusRemittance.amount = m_OtherInfoAmount(p_oRs["ORIGINALCONTROLSUM"], DBNull.Value.Equals(p_oRs["PAYMENTCURRENCY"]) ? p_oRs["ACCOUNTCURRENCY"] : p_oRs["PAYMENTCURRENCY"], culture, l_lstCcy);
            p_oStatusRemittance.idnbtrn = m_StatusInt(p_oRs["ORIGINALNUMBEROFTRANSACTIONS"]);
            p_oStatusRemittance.idultimate = m_StatusText(p_oRs["ULTIMATE"]);
            p_oStatusRemittance.statusreasoncode = m_StatusText(p_oRs["REASONCODE"]);
            p_oStatusRemittance.statusorigin = m_StatusText(DBNull.Value.Equals(p_oRs["ORIGINATORNAME"]) ? p_oRs["ORIGINATORID"] : p_oRs["ORIGINATORNAME"]);
            p_oStatusRemittance.statusinfos = m_StatusText(p_oRs["ADDITIONALINFORMATION"]);
            p_oStatusRemittance.nbtrn = m_StatusInt(p_oRs["NBTRN"]);
        }

        public List<StatusRemittance> StatusRemittancesList(UMAPILib.UMAPIUser p_oLoggedUser, sqlparamsremittance p_oParams, ref int p_iCount)
        {
            var list = new List<StatusRemittance>();
            ADODB.Connection cnn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rst = new ADODB.Recordset();

            try
            {
                Currency curr = new Currency();
                List<Ccy> currencies = curr.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                string sFilter = "";

                if (p_oParams.filter.idmes != null) sFilter += String.Format(" AND IDMES = {0}", m_SqlNumber(p_oParams.filter.idmes));
                if (p_oParams.filter.origin != null) sFilter += String.Format(" AND VPNAME = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.bank != null) sFilter += String.Format(" AND MESSAGEBIC = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));
                if (p_oParams.filter.libbank != null) sFilter += String.Format(" AND BANKDESC LIKE N'%{0}%'", p_oParams.filter.libbank.Replace("'", "''"));
                if (p_oParams.filter.account != null) sFilter += String.Format(" AND ACCOUNT LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"));
                if (p_oParams.filter.remid != null) sFilter += String.Format(" AND ORIGINALPAYMENTINFORMATIONIDEN LIKE N'%{0}%'", p_oParams.filter.remid.Replace("'", "''"));
                if (p_oParams.filter.status != null) sFilter += String.Format(" AND PAYMENTINFORMATIONSTATUS = N'{0}'", p_oParams.filter.status.Replace("'", "''"));
                if (p_oParams.filter.amount1type != null && p_oParams.filter.amount1 != null) sFilter += String.Format(" AND ORIGINALCONTROLSUM {1} {0}", m_SqlNumber(p_oParams.filter.amount1), m_SqlOperator(p_oParams.filter.amount1type));
                if (p_oParams.filter.amount2type != null && p_oParams.filter.amount2 != null) sFilter += String.Format(" AND ORIGINALCONTROLSUM {1} {0}", m_SqlNumber(p_oParams.filter.amount2), m_SqlOperator(p_oParams.filter.amount2type));
                if (p_oParams.filter.statusdatefrom != null) sFilter += String.Format(" AND CREATIONDATETIME >= {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.statusdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.statusdateto != null) sFilter += String.Format(" AND CREATIONDATETIME < {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.statusdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.execdatefrom != null) sFilter += String.Format(" AND EXECUTIONDATE >= {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.execdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.execdateto != null) sFilter += String.Format(" AND EXECUTIONDATE < {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.execdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.idultimate != null) sFilter += String.Format(" AND ULTIMATE LIKE N'%{0}%'", p_oParams.filter.idultimate.Replace("'", "''"));
                if (p_oParams.filter.accountowner != null) sFilter += String.Format(" AND ACCOUNTOWNER LIKE N'%{0}%'", p_oParams.filter.accountowner.Replace("'", "''"));
                if (p_oParams.filter.statusorigin != null) sFilter += String.Format(" AND (ORIGINATORNAME LIKE N'%{0}%' OR ORIGINATORID LIKE N'%{0}%')", p_oParams.filter.statusorigin.Replace("'", "''"));
                if (p_oParams.filter.statusinfos != null) sFilter += String.Format(" AND ADDITIONALINFORMATION LIKE N'%{0}%'", p_oParams.filter.statusinfos.Replace("'", "''"));
                // Keeps only the remittances of the latest status message of each bank, as the
                // file list does.
                if (p_oParams.filter.laststatus == "1") sFilter += " AND EXISTS (SELECT 1 FROM (SELECT MESSAGEBIC AS LAST_BIC, MAX(CREATIONDATETIME) AS LAST_DATE FROM DTSACCTSTATUS_MESSAGE GROUP BY MESSAGEBIC) MSG2 WHERE MESSAGEBIC = LAST_BIC AND CREATIONDATETIME = LAST_DATE)";

                cnn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = cnn;
                string sql = String.Format("({0}) T WHERE IDRM IS NOT NULL {1}", m_GetRemittanceSQL(p_oLoggedUser.IsOracleConnection()), sFilter);

                cmd.CommandText = String.Format(
                    "SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, T.* FROM {1}) TAB " +
                    "WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                    m_GetRemittanceSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder),
                    sql,
                    (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                    p_oParams.currentPage * p_oParams.pageSize);

                object nb;
                rst = cmd.Execute(out nb, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while (!rst.EOF)
                {
                    StatusRemittance cls = new StatusRemittance();
                    m_FillStatusRemittance(cls, rst, p_oLoggedUser.GetUserLanguageCulture(), currencies);
                    list.Add(cls);
                    rst.MoveNext();
                }
                rst.Close();
                cmd = null;

                // Detailed statuses of each remittance: status, number of transactions and sum.
                foreach (StatusRemittance cls in list)
                {
                    ADODB.Command cmdStatus = new ADODB.Command();
                    cmdStatus.ActiveConnection = cnn;
                    cmdStatus.CommandText = "SELECT DETAILEDSTATUS, DETAILEDNUMBEROFTRANSACTIONS, DETAILEDCONTROLSUM FROM DTSACCTSTATUS_REM_NBSTATUS WHERE IDRM = ?";
                    cmdStatus.Parameters.Append(cmdStatus.CreateParameter("IDRM", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Convert.ToInt64(cls.idrem, CultureInfo.InvariantCulture)));
                    rst = cmdStatus.Execute(out nb, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                    cls.idstatus = new List<RemStatus>();
                    while (!rst.EOF)
                    {
                        RemStatus remStatus = new RemStatus();
                        remStatus.status = m_StatusText(rst["DETAILEDSTATUS"]);
                        remStatus.nbtrn = m_StatusText(rst["DETAILEDNUMBEROFTRANSACTIONS"]);
                        remStatus.amount = m_OtherInfoAmount(rst["DETAILEDCONTROLSUM"], null, p_oLoggedUser.GetUserLanguageCulture(), currencies);
                        cls.idstatus.Add(remStatus);
                        rst.MoveNext();
                    }
                    rst.Close();
                }

                if (p_oParams.bGetCount)
                {
                    ADODB.Command cmdCount = new ADODB.Command();
                    cmdCount.ActiveConnection = cnn;
                    cmdCount.CommandText = String.Format("SELECT COUNT(*) FROM {0}", sql);
                    rst = cmdCount.Execute(out nb, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                    if (!rst.EOF)
                    {
                        p_iCount = (int)rst.Fields[0].Value;
                    }
                }
                cnn.Close();
                cnn = null;
            }
            catch (Exception ex)
            {
                if (cnn != null && cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    cnn.Close();
                throw ex;
            }

            return list;
        }
    }
}

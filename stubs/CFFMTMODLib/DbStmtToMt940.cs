// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the work
// DTS/MT940/DBDTSACCTSTMT_TO_MT940, which the statement export of DALLEMEX's IMPSTMT.RunRptExpStmt (type 101, format 21)
// runs with the condition " WHERE dtsacctstmt_statement.VPNAME = ... AND ..." and an output file. Each statement the
// condition selects (DTSACCTSTMT_STATEMENT) is written as one MT940 message with its entries (DTSACCTSTMT_ENTRY):
// :20: reference, :25: account (IBAN), :28C: statement number, :60F: opening balance, one :61: statement line and
// :86: information per entry, :62F: closing balance, :64: closing available balance when there is one; "-" ends it.
// A :61: line carries the value date of its entry, or its booking date where it has none (a balance correction on
// the booking date).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace CFFMTMODLib
{
    internal static class DbStmtToMt940
    {
        public static bool Handles(string p_strWork)
        {
            return string.Equals(p_strWork, "DBDTSACCTSTMT_TO_MT940", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>Writes the statements selected by p_strWhere to p_strOutput; returns the number of statements.</summary>
        public static int Convert(FmtDb p_oDb, string p_strWhere, string p_strOutput)
        {
            List<object[]> l_lstStmts = p_oDb.Rows("SELECT IDSTMT, STATEMENTID, IBANACCOUNTID, ACCOUNTCURRENCY, OPENINGBALANCEAMOUNT, OPENINGBALANCECREDITINDICATOR, OPENINGBALANCEDATETIME, " +
                                                   "CLOSINGBALANCEAMOUNT, CLOSINGBALANCECREDITINDICATOR, CLOSINGBALANCEDATETIME, CLOSINGAVAILABLEBALANCEAMOUNT, CLOSINGAVAILABLEBALANCECREDID, " +
                                                   "CLOSINGAVAILABLEBALANCEDATETI FROM dtsacctstmt_statement " + p_strWhere + " ORDER BY IDSTMT");
            StringBuilder l_sbOut = new StringBuilder();
            foreach (object[] l_arrStmt in l_lstStmts)
            {
                string l_strCcy = FmtDb.Str(l_arrStmt[3]).Trim();
                l_sbOut.Append(":20:").Append(m_Cut("STMT" + FmtDb.Str(l_arrStmt[0]), 16)).Append("\r\n");
                l_sbOut.Append(":25:").Append(FmtDb.Str(l_arrStmt[2]).Trim()).Append("\r\n");
                l_sbOut.Append(":28C:").Append(FmtDb.Str(l_arrStmt[1])).Append("\r\n");
                l_sbOut.Append(":60F:").Append(m_Balance(l_arrStmt[5], l_arrStmt[6], l_strCcy, l_arrStmt[4])).Append("\r\n");

                foreach (object[] l_arrEntry in p_oDb.Rows("SELECT VALUEDATETIME, BOOKINGDATETIME, CREDITINDICATOR, RESERVALINDICATOR, AMOUNT, REFERENCE, ACCOUNTSERVICERREFERENCE, ADDITIONALINFORMATION " +
                                                             "FROM DTSACCTSTMT_ENTRY WHERE IDSTMT = ? ORDER BY STATEMENTENTRYID, IDENTRY", l_arrStmt[0]))
                {
                    string l_strMark = (FmtDb.Int(l_arrEntry[3]) == 1 ? "R" : "") + (FmtDb.Int(l_arrEntry[2]) == 1 ? "C" : "D");
                    string l_strRef = m_Cut(FmtDb.Str(l_arrEntry[5]).Trim(), 16);
                    string l_strBankRef = m_Cut(FmtDb.Str(l_arrEntry[6]).Trim(), 16);
                    l_sbOut.Append(":61:").Append(m_Date(l_arrEntry[0] is DBNull ? l_arrEntry[1] : l_arrEntry[0], "yyMMdd")).Append(m_Date(l_arrEntry[1], "MMdd")).Append(l_strMark)
                           .Append(m_Amount(l_arrEntry[4])).Append("NTRF").Append(l_strRef.Length > 0 ? l_strRef : "NONREF")
                           .Append(l_strBankRef.Length > 0 ? "//" + l_strBankRef : "").Append("\r\n");
                    string l_strInfo = FmtDb.Str(l_arrEntry[7]).Trim();
                    if (l_strInfo.Length > 0)
                        l_sbOut.Append(":86:").Append(m_Cut(l_strInfo.Replace("\r", " ").Replace("\n", " "), 390)).Append("\r\n");
                }

                l_sbOut.Append(":62F:").Append(m_Balance(l_arrStmt[8], l_arrStmt[9], l_strCcy, l_arrStmt[7])).Append("\r\n");
                if (!(l_arrStmt[12] is DBNull) && l_arrStmt[12] != null)
                    l_sbOut.Append(":64:").Append(m_Balance(l_arrStmt[11], l_arrStmt[12], l_strCcy, l_arrStmt[10])).Append("\r\n");
                l_sbOut.Append("-\r\n");
            }
            File.WriteAllText(p_strOutput, l_sbOut.ToString(), new UTF8Encoding(false));
            return l_lstStmts.Count;
        }

        private static string m_Balance(object p_oCredit, object p_oDate, string p_strCcy, object p_oAmount)
        {
            return (FmtDb.Int(p_oCredit) == 1 ? "C" : "D") + m_Date(p_oDate, "yyMMdd") + p_strCcy + m_Amount(p_oAmount);
        }

        private static string m_Date(object p_oValue, string p_strFormat)
        {
            return (p_oValue == null || p_oValue is DBNull) ? "" : System.Convert.ToDateTime(p_oValue, CultureInfo.InvariantCulture).ToString(p_strFormat, CultureInfo.InvariantCulture);
        }

        /// <summary>An MT940 amount: no sign, a comma before the decimals.</summary>
        private static string m_Amount(object p_oValue)
        {
            decimal l_dAmount = (p_oValue == null || p_oValue is DBNull) ? 0M : System.Convert.ToDecimal(p_oValue, CultureInfo.InvariantCulture);
            return Math.Abs(l_dAmount).ToString("0.00", CultureInfo.InvariantCulture).Replace('.', ',');
        }

        private static string m_Cut(string p_strValue, int p_iMax)
        {
            return p_strValue.Length > p_iMax ? p_strValue.Substring(0, p_iMax) : p_strValue;
        }
    }
}

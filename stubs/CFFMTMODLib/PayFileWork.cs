// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the payment file works that
// ZALDALIN's CONSTITUTE.GeneratePayFile runs per payment type.
//   - DTS/DTSPAY/DB_TO_PAYFILE_<type> (DOM, INT: treasury; VDOM, VINT, PREL), the intermediate file: arguments
//     (connection, intermediate file, issuing bank, entity, parties, profile id, format code, regime, same execution
//     date, same currency, remittance id, debit type, random, connection type, pay mode); it writes the transactions
//     the generation marked (DTSPAYVIR: STATUS 1008 and that RANDOM, of that entity, bank, profile and remittance
//     when given): a first line "DTSPAY;<work>;<bank>;<entity>;<format code>;<regime>;<profile name>", then one line
//     per transaction IDTRSVIR;IDREMISE;REFERENCE;ACCT_FROM;PAYE;ACCT_TO;AMOUNT;CURRENCY_AMOUNT;OP_DATE (yyyy-MM-dd);
//     DONORDRE;<payee's name>;<payee's bank name>;ECO_MOTIF;TEXTELIBRE (the payee of the transfer's own payee row,
//     else of DTSPAYBENEF, else its code).
//   - the final work named by the payment profile (input: an intermediate file, -outputfile: and -linkfile:): the
//     payment file in the format that the profile names: CFONB 160 transfers for VIR_160 (Cfonb160), else
//     "H;<bank>;<entity>;<format code>;<count>;<total>" then "T;<reference>;<debited account>;<payee>;
//     <credited account>;<amount>;<currency>;<execution date>" per transaction; and its link file, one fixed-width
//     line per transaction as GeneratePayFile reads it: file id (14, next DTSPAYGENFILE id), IDTRSVIR (11),
//     IDREMISE (11), interchange (14: the file id), message (16: the remittance), reference (16), position in the
//     payment file (10).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace CFFMTMODLib
{
    internal static class PayFileWork
    {
        private const string HEADER = "DTSPAY;";

        public static bool IsIntermediateWork(string p_strProduct, string p_strProject, string p_strWork)
        {
            return string.Equals(p_strProduct, "DTS", StringComparison.OrdinalIgnoreCase)
                && string.Equals(p_strProject, "DTSPAY", StringComparison.OrdinalIgnoreCase)
                && p_strWork.StartsWith("DB_TO_PAYFILE_", StringComparison.OrdinalIgnoreCase);
        }

        public static bool IsIntermediateFile(string p_strFile)
        {
            using (StreamReader l_oReader = new StreamReader(p_strFile, Encoding.UTF8))
            {
                string l_strLine = l_oReader.ReadLine();
                return l_strLine != null && l_strLine.StartsWith(HEADER, StringComparison.Ordinal);
            }
        }

        /// <summary>Writes the intermediate file of the marked transactions; their number.</summary>
        public static int Intermediate(FmtDb p_oDb, string p_strWork, List<string> p_lstArgs)
        {
            if (p_lstArgs.Count < 13)
                throw new ApplicationException("The work needs the arguments of the intermediate file (" + p_lstArgs.Count + " given).");

            string l_strSql = "SELECT V.IDTRSVIR, V.IDREMISE, V.REFERENCE, V.ACCT_FROM, V.PAYE, V.ACCT_TO, V.AMOUNT, V.CURRENCY_AMOUNT, V.OP_DATE, V.DONORDRE, " +
                              "COALESCE(T.BENEF_LABEL, B.BENEF_LABEL, V.PAYE), COALESCE(T.BENEF_BANK_NAME, B.BENEF_BANK_NAME), V.ECO_MOTIF, V.TEXTELIBRE FROM DTSPAYVIR V " +
                              "LEFT JOIN DTSPAYBENEF_TMP T ON T.IDTRSVIRPROD = V.IDTRSVIR LEFT JOIN DTSPAYBENEF B ON B.BENEF_NAME = V.PAYE AND B.VPNAME = V.VPNAME " +
                              "WHERE V.STATUS = 1008 AND V.RANDOM = ? AND V.VPNAME = ? AND V.BANKEMET = ? AND V.IDPROFIL = ?";
            List<object> l_lstValues = new List<object> { long.Parse(p_lstArgs[12], CultureInfo.InvariantCulture), p_lstArgs[3], p_lstArgs[2], long.Parse(p_lstArgs[5], CultureInfo.InvariantCulture) };
            if (p_lstArgs[10].Length > 0)
            {
                l_strSql += " AND V.IDREMISE = ?";
                l_lstValues.Add(p_lstArgs[10]);
            }
            List<object[]> l_lstRows = p_oDb.Rows(l_strSql + " ORDER BY V.IDREMISE, V.IDTRSVIR", l_lstValues.ToArray());
            string l_strProfile = FmtDb.Str(p_oDb.Scalar("SELECT PROFORMNAME FROM DTSPAYPROFIL_PAY WHERE IDPROFIL = ?", long.Parse(p_lstArgs[5], CultureInfo.InvariantCulture))).Trim();

            StringBuilder l_sbFile = new StringBuilder();
            l_sbFile.Append(HEADER).Append(string.Join(";", p_strWork, p_lstArgs[2], p_lstArgs[3], p_lstArgs[6], p_lstArgs[7], l_strProfile)).Append("\r\n");
            foreach (object[] l_arrRow in l_lstRows)
            {
                for (int i = 0; i < l_arrRow.Length; i++)
                {
                    if (i > 0)
                        l_sbFile.Append(';');
                    l_sbFile.Append(l_arrRow[i] is DateTime ? ((DateTime)l_arrRow[i]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : FmtDb.Str(l_arrRow[i]).Trim());
                }
                l_sbFile.Append("\r\n");
            }
            File.WriteAllText(p_lstArgs[1], l_sbFile.ToString(), new UTF8Encoding(false));
            return l_lstRows.Count;
        }

        /// <summary>Writes the payment file and the link file of an intermediate file; its file id.</summary>
        public static long Final(FmtDb p_oDb, string p_strInput, string p_strOutput, string p_strLinkFile)
        {
            string[] l_arrLines = File.ReadAllText(p_strInput, Encoding.UTF8).Replace("\r\n", "\n").TrimEnd('\n').Split('\n');
            string[] l_arrHeader = l_arrLines[0].Split(';');
            long l_lFileId = Convert.ToInt64(p_oDb.Scalar("SELECT COALESCE(MAX(IDFIC), 0) + 1 FROM DTSPAYGENFILE"), CultureInfo.InvariantCulture);

            // IDTRSVIR;IDREMISE;REFERENCE;ACCT_FROM;PAYE;ACCT_TO;AMOUNT;CURRENCY_AMOUNT;OP_DATE;DONORDRE;name;bank;ECO_MOTIF;TEXTELIBRE
            List<string[]> l_lstTrn = new List<string[]>();
            for (int i = 1; i < l_arrLines.Length; i++)
            {
                l_lstTrn.Add(l_arrLines[i].Split(new[] { ';' }, 14));
            }
            List<int> l_lstPositions = new List<int>();
            if (l_arrHeader.Length > 6 && Cfonb160.IsFormatOf(l_arrHeader[6]))
            {
                File.WriteAllText(p_strOutput, Cfonb160.Write(l_lstTrn, l_lstPositions), Encoding.GetEncoding(28591));
            }
            else
            {
                File.WriteAllText(p_strOutput, m_Lines(l_arrHeader, l_lstTrn, l_lstPositions), new UTF8Encoding(false));
            }

            StringBuilder l_sbLinks = new StringBuilder();
            for (int i = 0; i < l_lstTrn.Count; i++)
            {
                string[] l_arrTrn = l_lstTrn[i];
                l_sbLinks.Append(Fixed(l_lFileId.ToString(CultureInfo.InvariantCulture), 14)).Append(Fixed(l_arrTrn[0], 11)).Append(Fixed(l_arrTrn[1], 11))
                         .Append(Fixed(l_lFileId.ToString(CultureInfo.InvariantCulture), 14)).Append(Fixed(l_arrTrn[1], 16)).Append(Fixed(l_arrTrn[2], 16))
                         .Append(Fixed(l_lstPositions[i].ToString(CultureInfo.InvariantCulture), 10)).Append("\r\n");
            }
            File.WriteAllText(p_strLinkFile, l_sbLinks.ToString(), new UTF8Encoding(false));
            return l_lFileId;
        }

        /// <summary>The payment file "H;…" / "T;…" of the transactions; p_lstPositions gets the line of each.</summary>
        private static string m_Lines(string[] p_arrHeader, List<string[]> p_lstTrn, List<int> p_lstPositions)
        {
            StringBuilder l_sbPayments = new StringBuilder();
            decimal l_decTotal = 0;
            foreach (string[] l_arrTrn in p_lstTrn)
            {
                decimal l_decAmount = decimal.Parse(l_arrTrn[6], CultureInfo.InvariantCulture);
                l_decTotal += l_decAmount;
                l_sbPayments.Append(string.Join(";", "T", l_arrTrn[2], l_arrTrn[3], l_arrTrn[4], l_arrTrn[5], l_decAmount.ToString("0.00", CultureInfo.InvariantCulture), l_arrTrn[7], l_arrTrn[8])).Append("\r\n");
                p_lstPositions.Add(p_lstPositions.Count + 2);
            }
            string l_strHeader = string.Join(";", "H", p_arrHeader[2], p_arrHeader[3], p_arrHeader[4], p_lstTrn.Count.ToString(CultureInfo.InvariantCulture), l_decTotal.ToString("0.00", CultureInfo.InvariantCulture));
            return l_strHeader + "\r\n" + l_sbPayments.ToString();
        }

        /// <summary>p_strValue cut or padded with blanks to p_iWidth characters.</summary>
        internal static string Fixed(string p_strValue, int p_iWidth)
        {
            return p_strValue.Length > p_iWidth ? p_strValue.Substring(0, p_iWidth) : p_strValue.PadRight(p_iWidth);
        }
    }
}

// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the works of the anti-fraud bank files
// in the CFONB 160 transfer format (project VIR_160): records of 160 characters, per remittance one sender record "03"
// (date DDMMY, payer's name, currency, branch, account and bank codes), its payee records "06" (reference, name, bank
// name, balance-of-payments code, branch, account, amount in cents, label, bank code) and a total record "08".
//   DEMAT (TorsaTo AfTasks) reads the transactions: {"Transaction":[{…}]}, one object per "06" record whose properties are
//     the columns of DTSAFBANKFILECP: HPNUM (rank of the remittance), POSITION (rank in the remittance), CTL_REF_TRANS,
//     CTL_CPTDEBIT, CTL_DEVISE, CTL_MONTANT, CTL_EXEC_DATE (yyyy-MM-dd), CTL_URGENT, DEBTOR_NAME, DEBTOR_ACCOUNT,
//     CREDITOR_NAME, CREDITOR_ACCOUNT, CTL_CPTCREDIT, CREDITOR_BANK_NAME, CREDITOR_MOTIF, CREDITOR_BANK_COUNTRY,
//     MOTIF_ECO, LOCALACCOUNTID; an account is bank code + branch code + account number.
//   DelRejet (ZALDALIN MANAGEFILE GenLinkFile) writes the link file: the transfers listed in the /AFMODIF file (a header
//     line, then one row "HPNUM";"POSITION";"DATEOPE";… per transfer, DATEOPE ddMMyyyy when the date was changed) with
//     the sender records (date changed) and totals of their remittances.
//   The payment file of the profile VIR_160 (PayFileWork) is written in this format: a remittance per remittance id,
//     debited account, execution date and currency of its transactions (the sender's name is the ordering party, the
//     remittance reference its id), a transfer record per transaction (payee's name and bank name, balance-of-payments
//     code, free text as label); accounts of bank code (5), branch code (5) and account number (11).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace CFFMTMODLib
{
    internal static class Cfonb160
    {
        private class Remittance { public string Sender; public List<string> Transfers = new List<string>(); }

        public static bool Handles(string p_strProject, string p_strWork)
        {
            return string.Equals(p_strProject, "VIR_160", StringComparison.OrdinalIgnoreCase)
                && (string.Equals(p_strWork, "DEMAT", StringComparison.OrdinalIgnoreCase) || string.Equals(p_strWork, "DelRejet", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Whether the payment profile p_strProfile names this format.</summary>
        public static bool IsFormatOf(string p_strProfile)
        {
            return string.Equals(p_strProfile, "VIR_160", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The CFONB 160 transfer file of the transactions of a payment file (PayFileWork's fields); p_lstPositions gets
        /// the line of each transfer record.
        /// </summary>
        public static string Write(List<string[]> p_lstTrn, List<int> p_lstPositions)
        {
            StringBuilder l_sbFile = new StringBuilder();
            int l_iLine = 0;
            string l_strOpen = null;
            long l_lTotal = 0;
            foreach (string[] l_arrTrn in p_lstTrn)
            {
                // IDTRSVIR;IDREMISE;REFERENCE;ACCT_FROM;PAYE;ACCT_TO;AMOUNT;CURRENCY_AMOUNT;OP_DATE;DONORDRE;name;bank;ECO_MOTIF;TEXTELIBRE
                string l_strKey = string.Join(";", l_arrTrn[1], l_arrTrn[3], l_arrTrn[7], l_arrTrn[8]);
                if (l_strKey != l_strOpen)
                {
                    if (l_strOpen != null)
                    {
                        m_Total(l_sbFile, l_lTotal);
                        l_iLine++;
                    }
                    DateTime l_dtDate = DateTime.ParseExact(l_arrTrn[8], "yyyy-MM-dd", CultureInfo.InvariantCulture);
                    string l_strDebtor = PayFileWork.Fixed(l_arrTrn[3], 21);
                    l_sbFile.Append("0302" + new string(' ', 21) + l_dtDate.ToString("ddMM", CultureInfo.InvariantCulture) + (l_dtDate.Year % 10) + PayFileWork.Fixed(l_arrTrn[9], 24) + PayFileWork.Fixed(l_arrTrn[1], 7) +
                                    new string(' ', 19) + (l_arrTrn[7] == "EUR" ? "E" : l_arrTrn[7].Substring(0, 1)) + new string(' ', 5) + l_strDebtor.Substring(5) + new string(' ', 47) +
                                    l_strDebtor.Substring(0, 5) + new string(' ', 6) + "\r\n");
                    l_iLine++;
                    l_strOpen = l_strKey;
                    l_lTotal = 0;
                }
                long l_lAmount = (long)Math.Round(decimal.Parse(l_arrTrn[6], CultureInfo.InvariantCulture) * 100);
                string l_strCreditor = PayFileWork.Fixed(l_arrTrn[5], 21);
                l_sbFile.Append("0602" + new string(' ', 14) + PayFileWork.Fixed(l_arrTrn[2], 12) + PayFileWork.Fixed(l_arrTrn[10], 24) + PayFileWork.Fixed(l_arrTrn[11], 20) + PayFileWork.Fixed(l_arrTrn[12], 6) + l_strCreditor.Substring(5) +
                                l_lAmount.ToString("D16", CultureInfo.InvariantCulture) + PayFileWork.Fixed(l_arrTrn[13], 31) + l_strCreditor.Substring(0, 5) + new string(' ', 12) + "\r\n");
                p_lstPositions.Add(++l_iLine);
                l_lTotal += l_lAmount;
            }
            if (l_strOpen != null)
                m_Total(l_sbFile, l_lTotal);
            return l_sbFile.ToString();
        }

        /// <summary>Appends the total record of a remittance.</summary>
        private static void m_Total(StringBuilder p_sbFile, long p_lTotal)
        {
            p_sbFile.Append("0802" + new string(' ', 98) + p_lTotal.ToString("D16", CultureInfo.InvariantCulture) + new string(' ', 42) + "\r\n");
        }

        /// <summary>Runs the work p_strWork on the file p_strInput (and the list p_strList of DelRejet); a line of trace.</summary>
        public static string Run(string p_strWork, string p_strInput, string p_strList, string p_strOutput)
        {
            List<Remittance> l_lstRemittances = m_Read(p_strInput);
            if (string.Equals(p_strWork, "DEMAT", StringComparison.OrdinalIgnoreCase))
                return m_Demat(l_lstRemittances, p_strOutput) + " transaction(s) of [" + p_strInput + "] written to [" + p_strOutput + "].";
            return m_LinkFile(l_lstRemittances, p_strList, p_strOutput) + " transaction(s) of [" + p_strInput + "] written to the link file [" + p_strOutput + "].";
        }

        private static int m_Demat(List<Remittance> p_lstRemittances, string p_strOutput)
        {
            JArray l_oRows = new JArray();
            for (int h = 0; h < p_lstRemittances.Count; h++)
            {
                string l_strSender = p_lstRemittances[h].Sender;
                string l_strDebtor = m_Field(l_strSender, 150, 5) + m_Field(l_strSender, 87, 5) + m_Field(l_strSender, 92, 11);
                for (int p = 0; p < p_lstRemittances[h].Transfers.Count; p++)
                {
                    string l_strRecord = p_lstRemittances[h].Transfers[p];
                    string l_strCreditor = m_Field(l_strRecord, 144, 5) + m_Field(l_strRecord, 81, 5) + m_Field(l_strRecord, 86, 11);
                    l_oRows.Add(new JObject(
                        new JProperty("HPNUM", h + 1), new JProperty("POSITION", p + 1), new JProperty("CTL_REF_TRANS", m_Field(l_strRecord, 19, 12)),
                        new JProperty("CTL_CPTDEBIT", l_strDebtor), new JProperty("CTL_DEVISE", m_Field(l_strSender, 81, 1) == "E" ? "EUR" : m_Field(l_strSender, 81, 1)),
                        new JProperty("CTL_MONTANT", m_Amount(l_strRecord, 97)), new JProperty("CTL_EXEC_DATE", m_Date(m_Field(l_strSender, 26, 5)).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
                        new JProperty("CTL_URGENT", "0"), new JProperty("DEBTOR_NAME", m_Field(l_strSender, 31, 24)), new JProperty("DEBTOR_ACCOUNT", l_strDebtor),
                        new JProperty("CREDITOR_NAME", m_Field(l_strRecord, 31, 24)), new JProperty("CREDITOR_ACCOUNT", l_strCreditor), new JProperty("CTL_CPTCREDIT", l_strCreditor),
                        new JProperty("CREDITOR_BANK_NAME", m_Field(l_strRecord, 55, 20)), new JProperty("CREDITOR_MOTIF", m_Field(l_strRecord, 113, 31)),
                        new JProperty("CREDITOR_BANK_COUNTRY", "FR"), new JProperty("MOTIF_ECO", m_Field(l_strRecord, 75, 6)), new JProperty("LOCALACCOUNTID", l_strDebtor)));
                }
            }
            File.WriteAllText(p_strOutput, new JObject(new JProperty("Transaction", l_oRows)).ToString(Newtonsoft.Json.Formatting.None), new UTF8Encoding(false));
            return l_oRows.Count;
        }

        private static int m_LinkFile(List<Remittance> p_lstRemittances, string p_strList, string p_strOutput)
        {
            if (p_strList == null)
                throw new ApplicationException("The work needs the list of the transfers of the link file (/AFMODIF:).");
            Dictionary<string, string> l_dicListed = new Dictionary<string, string>();
            foreach (string l_strLine in File.ReadAllLines(p_strList).Skip(1))
            {
                List<string> l_lstValues = Regex.Matches(l_strLine, "\"([^\"]*)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
                if (l_lstValues.Count >= 2)
                    l_dicListed[l_lstValues[0] + "|" + l_lstValues[1]] = l_lstValues.Count > 2 ? l_lstValues[2] : "";
            }
            StringBuilder l_sbOut = new StringBuilder();
            int l_iCount = 0;
            for (int h = 0; h < p_lstRemittances.Count; h++)
            {
                List<int> l_lstKept = Enumerable.Range(0, p_lstRemittances[h].Transfers.Count).Where(p => l_dicListed.ContainsKey((h + 1) + "|" + (p + 1))).ToList();
                if (l_lstKept.Count == 0)
                    continue;
                string l_strSender = p_lstRemittances[h].Sender;
                string l_strDate = l_dicListed[(h + 1) + "|" + (l_lstKept[0] + 1)];
                if (l_strDate.Length == 8)
                    l_strSender = l_strSender.Substring(0, 25) + l_strDate.Substring(0, 4) + l_strDate.Substring(7, 1) + l_strSender.Substring(30);
                l_sbOut.Append(l_strSender).Append("\r\n");
                decimal l_decTotal = 0;
                foreach (int p in l_lstKept)
                {
                    l_sbOut.Append(p_lstRemittances[h].Transfers[p]).Append("\r\n");
                    l_decTotal += m_Amount(p_lstRemittances[h].Transfers[p], 97);
                }
                l_sbOut.Append("08" + l_strSender.Substring(2, 16) + new string(' ', 84) + ((long)(l_decTotal * 100)).ToString("D16") + new string(' ', 42)).Append("\r\n");
                l_iCount += l_lstKept.Count;
            }
            File.WriteAllText(p_strOutput, l_sbOut.ToString(), Encoding.GetEncoding(28591));
            return l_iCount;
        }

        /// <summary>The remittances of a CFONB 160 transfer file, their totals checked.</summary>
        private static List<Remittance> m_Read(string p_strFile)
        {
            List<Remittance> l_lstRemittances = new List<Remittance>();
            Remittance l_oOpen = null;
            foreach (string l_strRecord in m_Records(File.ReadAllText(p_strFile, Encoding.GetEncoding(28591))))
            {
                string l_strCode = l_strRecord.Substring(0, 2);
                if (l_strCode == "03" && l_oOpen == null)
                {
                    l_oOpen = new Remittance { Sender = l_strRecord };
                    m_Date(m_Field(l_strRecord, 26, 5));
                }
                else if (l_strCode == "06" && l_oOpen != null)
                    l_oOpen.Transfers.Add(l_strRecord);
                else if (l_strCode == "08" && l_oOpen != null)
                {
                    if (m_Amount(l_strRecord, 103) != l_oOpen.Transfers.Sum(t => m_Amount(t, 97)))
                        throw new ApplicationException("The total of remittance " + (l_lstRemittances.Count + 1) + " is not the sum of its transfers.");
                    l_lstRemittances.Add(l_oOpen);
                    l_oOpen = null;
                }
                else
                    throw new ApplicationException("Record [" + l_strRecord.TrimEnd() + "] is out of place in a CFONB 160 transfer file.");
            }
            if (l_lstRemittances.Count == 0 || l_oOpen != null)
                throw new ApplicationException("The file is not a CFONB 160 transfer file (sender, transfers and total records).");
            return l_lstRemittances;
        }

        /// <summary>The records of the file: its lines, or blocks of 160 characters when it has no line breaks.</summary>
        private static IEnumerable<string> m_Records(string p_strText)
        {
            foreach (string l_strLine in p_strText.Replace("\r", "").Split('\n'))
            {
                for (int i = 0; i < l_strLine.Length; i += 160)
                {
                    string l_strRecord = l_strLine.Substring(i, Math.Min(160, l_strLine.Length - i));
                    if (l_strRecord.Trim().Length > 0)
                        yield return l_strRecord.PadRight(160);
                }
            }
        }

        /// <summary>The field at the 1-based position p_iPos of p_iLength characters, trimmed.</summary>
        private static string m_Field(string p_strRecord, int p_iPos, int p_iLength)
        {
            return p_strRecord.Substring(p_iPos - 1, p_iLength).Trim();
        }

        /// <summary>The amount in cents of 16 digits at p_iPos.</summary>
        private static decimal m_Amount(string p_strRecord, int p_iPos)
        {
            return decimal.Parse(m_Field(p_strRecord, p_iPos, 16), NumberStyles.None, CultureInfo.InvariantCulture) / 100;
        }

        /// <summary>A date DDMMY (the last digit of the year), in the ten years around today.</summary>
        private static DateTime m_Date(string p_strDate)
        {
            int l_iYear = DateTime.Today.Year - 5 + ((p_strDate[4] - '0') - (DateTime.Today.Year - 5) % 10 + 10) % 10;
            return new DateTime(l_iYear, int.Parse(p_strDate.Substring(2, 2)), int.Parse(p_strDate.Substring(0, 2)));
        }
    }
}

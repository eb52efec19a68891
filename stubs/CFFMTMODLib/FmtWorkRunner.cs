// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the plain run of a work.
// The command line of a work is read as the callers build it:
//   - options "-outputfile:<file>" (an output), "-linkfile:<file>" (the link file, written empty: the plain run
//     links no transaction), "/AFMODIF:<file>" (a further input); other options (-transcoconnection:, -cset:) are
//     settings;
//   - a path whose folder exists: a non-empty existing file is an input, a "*.err" file is the error file, an
//     existing folder receives "<input name>.out", any other path is an output;
//   - "P" asks for a printed edition (PDF), as does an output named "*.pdf";
//   - " WHERE ..." / " ORDER BY ..." select the rows a work reads from the database when it has no input file;
//   - connection strings are not echoed; the other arguments are the data of a work that has neither.
// An input with no output named gives "<input>.out" and the error file "<input>.ERR". Each output receives the
// first input as it is, a PDF of its text, or the text of the selected rows / arguments. The work
// RALMEDEX/DTSPAY/JSONPYSXA_TO_XMLPYDTS converts for real (JsonPaymentToXml), as do the works
// CAMT053/CAMT054/PAIN002_2_NEXTBKMVT, which write "<output>.0", "<output>.1", … (IsoXmlToJson), the work
// DBDTSACCTSTMT_TO_MT940, which writes the selected statements and their entries as MT940 (DbStmtToMt940), and the
// works DEMAT and DelRejet of the CFONB 160 transfer files (VIR_160), their transactions and link files (Cfonb160),
// and the payment file works: DTS/DTSPAY/DB_TO_PAYFILE_<type> and a final work given their intermediate file
// (PayFileWork).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace CFFMTMODLib
{
    internal class FmtWorkRunner
    {
        #region Members
        private string m_strProduct;
        private string m_strProject;
        private string m_strWork;
        private StringBuilder m_sbTrace = new StringBuilder();

        private List<string> m_lstInputs = new List<string>();
        private List<string> m_lstOutputs = new List<string>();
        private List<string> m_lstOutputDirs = new List<string>();
        private List<string> m_lstLinkFiles = new List<string>();
        private List<string> m_lstArgs = new List<string>();
        private List<string> m_lstTokens;
        private string m_strErrFile = null;
        private bool m_bPrint = false;
        private string m_strWhere = null;
        private string m_strOrder = "";

        private static readonly Regex m_oOptionRegex = new Regex(@"^[-/]([A-Za-z]+):(.*)$", RegexOptions.Singleline);
        private static readonly Regex m_oTableRegex = new Regex(@"([A-Za-z_][A-Za-z0-9_$#]*)\.[A-Za-z_]");
        #endregion

        #region Properties
        public string Trace
        {
            get { return m_sbTrace.ToString(); }
        }
        #endregion

        #region Constructor
        public FmtWorkRunner(string p_strProduct, string p_strProject, string p_strWork, string p_strCmdLine)
        {
            m_strProduct = p_strProduct ?? "";
            m_strProject = p_strProject ?? "";
            m_strWork = p_strWork ?? "";
            m_AddTrace("Work [" + m_strProduct + "/" + m_strProject + "/" + m_strWork + "] started.");

            m_lstTokens = m_SplitArgs(p_strCmdLine ?? "");
            foreach (string l_strToken in m_lstTokens)
                m_Classify(l_strToken);

            if (m_lstInputs.Count > 0)
            {
                foreach (string l_strDir in m_lstOutputDirs)
                    m_lstOutputs.Add(Path.Combine(l_strDir, Path.GetFileName(m_lstInputs[0]) + ".out"));

                if (m_lstOutputs.Count == 0 && m_lstLinkFiles.Count == 0)
                {
                    m_lstOutputs.Add(m_lstInputs[0] + ".out");
                    if (m_strErrFile == null)
                        m_strErrFile = m_lstInputs[0] + ".ERR";
                }
            }
        }
        #endregion

        #region Command line
        /// <summary>Splits on blanks outside double quotes; quotes are removed and \" inside quotes stands for ".</summary>
        private static List<string> m_SplitArgs(string p_strCmdLine)
        {
            List<string> l_lstTokens = new List<string>();
            StringBuilder l_sbToken = new StringBuilder();
            bool l_bInQuotes = false;
            bool l_bHasToken = false;

            for (int i = 0; i < p_strCmdLine.Length; i++)
            {
                char c = p_strCmdLine[i];
                if (l_bInQuotes && c == '\\' && i + 1 < p_strCmdLine.Length && p_strCmdLine[i + 1] == '"')
                {
                    l_sbToken.Append('"');
                    i++;
                }
                else if (c == '"')
                {
                    l_bInQuotes = !l_bInQuotes;
                    l_bHasToken = true;
                }
                else if (!l_bInQuotes && char.IsWhiteSpace(c))
                {
                    if (l_bHasToken)
                        l_lstTokens.Add(l_sbToken.ToString());
                    l_sbToken.Clear();
                    l_bHasToken = false;
                }
                else
                {
                    l_sbToken.Append(c);
                    l_bHasToken = true;
                }
            }
            if (l_bHasToken)
                l_lstTokens.Add(l_sbToken.ToString());
            return l_lstTokens;
        }

        private void m_Classify(string p_strToken)
        {
            Match l_oOption = m_oOptionRegex.Match(p_strToken);
            if (l_oOption.Success)
            {
                string l_strName = l_oOption.Groups[1].Value.ToLowerInvariant();
                string l_strValue = m_LocalPath(l_oOption.Groups[2].Value);
                if (l_strName == "outputfile")
                    m_lstOutputs.Add(l_strValue);
                else if (l_strName == "linkfile")
                    m_lstLinkFiles.Add(l_strValue);
                else if (l_strName == "afmodif" && File.Exists(l_strValue))
                    m_lstInputs.Add(l_strValue);
                return;
            }

            string l_strTrimmed = p_strToken.Trim();
            if (l_strTrimmed == "P")
            {
                m_bPrint = true;
                return;
            }
            if (l_strTrimmed.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase))
            {
                m_strWhere = l_strTrimmed;
                return;
            }
            if (l_strTrimmed.StartsWith("ORDER BY", StringComparison.OrdinalIgnoreCase))
            {
                m_strOrder = l_strTrimmed;
                return;
            }
            if (l_strTrimmed.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 || l_strTrimmed.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0)
                return;

            if (l_strTrimmed.IndexOfAny(new char[] { '/', '\\' }) >= 0)
            {
                string l_strPath = m_LocalPath(l_strTrimmed);
                if (Directory.Exists(l_strPath))
                {
                    m_lstOutputDirs.Add(l_strPath);
                    return;
                }
                string l_strDir = Path.GetDirectoryName(l_strPath);
                if (!string.IsNullOrEmpty(l_strDir) && Directory.Exists(l_strDir))
                {
                    if (l_strPath.EndsWith(".err", StringComparison.OrdinalIgnoreCase))
                        m_strErrFile = l_strPath;
                    else if (File.Exists(l_strPath) && new FileInfo(l_strPath).Length > 0)
                        m_lstInputs.Add(l_strPath);
                    else
                        m_lstOutputs.Add(l_strPath);
                    return;
                }
            }

            if (l_strTrimmed.Length > 0)
                m_lstArgs.Add(l_strTrimmed);
        }

        private static string m_LocalPath(string p_strPath)
        {
            return Path.DirectorySeparatorChar == '/' ? p_strPath.Replace('\\', '/') : p_strPath;
        }
        #endregion

        #region Run
        public void Run(FmtDb p_oDb)
        {
            if (string.Equals(m_strProduct, "RALMEDEX", StringComparison.OrdinalIgnoreCase)
                && string.Equals(m_strProject, "DTSPAY", StringComparison.OrdinalIgnoreCase)
                && string.Equals(m_strWork, "JSONPYSXA_TO_XMLPYDTS", StringComparison.OrdinalIgnoreCase))
            {
                if (m_lstInputs.Count == 0 || m_lstOutputs.Count == 0)
                    throw new ApplicationException("The work needs a JSON input file and an XML output file.");

                m_AddTrace("Input [" + m_lstInputs[0] + "].");
                int l_iCount = JsonPaymentToXml.Convert(m_lstInputs[0], m_lstOutputs[0]);
                m_AddTrace(l_iCount + " payment(s) written to [" + m_lstOutputs[0] + "].");
            }
            else if (IsoXmlToJson.Handles(m_strWork) && m_lstInputs.Count > 0 && m_lstOutputs.Count > 0)
            {
                m_AddTrace("Input [" + m_lstInputs[0] + "].");
                int l_iCount = IsoXmlToJson.Convert(m_strWork, m_lstInputs[0], m_lstOutputs[0]);
                m_AddTrace(l_iCount + " output(s) written to [" + m_lstOutputs[0] + ".0" + (l_iCount > 1 ? " .. ." + (l_iCount - 1) : "") + "].");
            }
            else if (DbStmtToMt940.Handles(m_strWork) && m_strWhere != null && m_lstOutputs.Count > 0)
            {
                int l_iCount = DbStmtToMt940.Convert(p_oDb, m_strWhere, m_lstOutputs[0]);
                m_AddTrace(l_iCount + " statement(s) written to [" + m_lstOutputs[0] + "].");
            }
            else if (Cfonb160.Handles(m_strProject, m_strWork) && m_lstInputs.Count > 0 && m_lstOutputs.Count > 0)
            {
                m_AddTrace(Cfonb160.Run(m_strWork, m_lstInputs[0], m_lstInputs.Count > 1 ? m_lstInputs[m_lstInputs.Count - 1] : null, m_lstOutputs[0]));
            }
            else if (PayFileWork.IsIntermediateWork(m_strProduct, m_strProject, m_strWork))
            {
                m_AddTrace(PayFileWork.Intermediate(p_oDb, m_strWork, m_lstTokens) + " transaction(s) written to [" + m_lstTokens[1] + "].");
            }
            else if (m_lstInputs.Count > 0 && m_lstOutputs.Count > 0 && m_lstLinkFiles.Count > 0 && PayFileWork.IsIntermediateFile(m_lstInputs[0]))
            {
                m_AddTrace("Payment file " + PayFileWork.Final(p_oDb, m_lstInputs[0], m_lstOutputs[0], m_lstLinkFiles[0]) + " written to [" + m_lstOutputs[0] + "], its link file to [" + m_lstLinkFiles[0] + "].");
            }
            else
            {
                m_RunPlain(p_oDb);
            }

            if (m_strErrFile != null && !File.Exists(m_strErrFile))
                File.WriteAllBytes(m_strErrFile, new byte[0]);

            m_AddTrace("Work [" + m_strProduct + "/" + m_strProject + "/" + m_strWork + "] ended.");
        }

        private void m_RunPlain(FmtDb p_oDb)
        {
            if (m_lstOutputs.Count == 0 && m_lstLinkFiles.Count == 0)
                throw new ApplicationException("No output file in the command line of the work.");

            // The data of the work: its first input file, else the selected rows, else its arguments.
            string l_strSource = null;
            List<string> l_lstLines;
            if (m_lstInputs.Count > 0)
            {
                l_strSource = m_lstInputs[0];
                foreach (string l_strInput in m_lstInputs)
                    m_AddTrace("Input [" + l_strInput + "] (" + new FileInfo(l_strInput).Length + " bytes).");
                l_lstLines = new List<string>(m_ReadText(l_strSource).Replace("\r\n", "\n").Split('\n'));
            }
            else if (m_strWhere != null)
            {
                l_lstLines = m_SelectRows(p_oDb);
            }
            else
            {
                l_lstLines = new List<string>();
                l_lstLines.Add(m_strProject + " / " + m_strWork);
                l_lstLines.AddRange(m_lstArgs);
            }

            foreach (string l_strOutput in m_lstOutputs)
            {
                if (m_bPrint || l_strOutput.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
                    PdfWriter.Write(l_strOutput, l_lstLines);
                else if (l_strSource != null)
                {
                    if (!string.Equals(Path.GetFullPath(l_strOutput), Path.GetFullPath(l_strSource)))
                        File.Copy(l_strSource, l_strOutput, true);
                }
                else
                    File.WriteAllText(l_strOutput, string.Join("\r\n", l_lstLines) + "\r\n", new UTF8Encoding(false));
                m_AddTrace("Output [" + l_strOutput + "] (" + new FileInfo(l_strOutput).Length + " bytes).");
            }

            foreach (string l_strLink in m_lstLinkFiles)
            {
                File.WriteAllBytes(l_strLink, new byte[0]);
                m_AddTrace("Link file [" + l_strLink + "] (no transaction linked).");
            }
        }

        /// <summary>Rows of the table the WHERE clause names (first "TABLE.COLUMN"), one line per row.</summary>
        private List<string> m_SelectRows(FmtDb p_oDb)
        {
            List<string> l_lstLines = new List<string>();
            l_lstLines.Add(m_strProject + " / " + m_strWork);
            Match l_oTable = m_oTableRegex.Match(m_strWhere);
            if (!l_oTable.Success)
            {
                // The selection names no table: the edition holds the selection itself.
                l_lstLines.Add(m_strWhere);
                if (m_strOrder.Length > 0)
                    l_lstLines.Add(m_strOrder);
                return l_lstLines;
            }

            List<string> l_lstNames;
            List<object[]> l_lstRows = p_oDb.Rows("SELECT * FROM " + l_oTable.Groups[1].Value + " " + m_strWhere + " " + m_strOrder, out l_lstNames);
            m_AddTrace(l_lstRows.Count + " row(s) read from [" + l_oTable.Groups[1].Value + "].");
            foreach (object[] l_arrRow in l_lstRows)
            {
                StringBuilder l_sbLine = new StringBuilder();
                for (int i = 0; i < l_arrRow.Length; i++)
                {
                    if (i > 0)
                        l_sbLine.Append("; ");
                    l_sbLine.Append(l_lstNames[i]).Append('=').Append(FmtDb.Str(l_arrRow[i]).Trim());
                }
                l_lstLines.Add(l_sbLine.ToString());
            }
            return l_lstLines;
        }

        /// <summary>Text of a file: UTF-8 (with or without BOM) when it decodes as such, else Latin-1.</summary>
        private static string m_ReadText(string p_strFile)
        {
            byte[] l_arrBytes = File.ReadAllBytes(p_strFile);
            try
            {
                int l_iStart = (l_arrBytes.Length >= 3 && l_arrBytes[0] == 0xEF && l_arrBytes[1] == 0xBB && l_arrBytes[2] == 0xBF) ? 3 : 0;
                return new UTF8Encoding(false, true).GetString(l_arrBytes, l_iStart, l_arrBytes.Length - l_iStart);
            }
            catch (DecoderFallbackException)
            {
                return Encoding.GetEncoding(28591).GetString(l_arrBytes);
            }
        }
        #endregion

        #region Errors and trace
        /// <summary>Records a failed run in the trace and in the error file of the work.</summary>
        public void Fail(string p_strMessage)
        {
            m_AddTrace("Error: " + p_strMessage);
            try
            {
                if (m_strErrFile != null)
                    File.AppendAllText(m_strErrFile, p_strMessage + "\r\n", new UTF8Encoding(false));
            }
            catch (IOException)
            {
                m_AddTrace("Error file [" + m_strErrFile + "] could not be written.");
            }
            m_AddTrace("Work [" + m_strProduct + "/" + m_strProject + "/" + m_strWork + "] ended in error.");
        }

        private void m_AddTrace(string p_strLine)
        {
            m_sbTrace.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).Append(' ').Append(p_strLine).Append("\r\n");
        }
        #endregion
    }
}

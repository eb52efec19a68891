// Stand-in for Microsoft ADO (COM, ADODB): the Oracle provider ran the parts' Oracle SQL as written; MariaDB in
// sql_mode=ORACLE runs most of it. The few constructs it cannot run are rewritten here, before execution, and nowhere
// else (the Oracle functions MariaDB lacks are stored functions in db/oracle_compat.sql):
//   LISTAGG(x, sep) [WITHIN GROUP (ORDER BY o)]  ->  GROUP_CONCAT(x [ORDER BY o] SEPARATOR sep)
//   INSERT … RETURNING col INTO ?                ->  INSERT … RETURNING col (the row fills the output parameter)
//   INSERT … RETURNING col INTO var  (in a block) ->  INSERT …; var := LAST_INSERT_ID()
//   TO_NCHAR(x, 'TM')                            ->  TO_NCHAR(x)
//   TO_CHAR(x)  (one argument: a number)         ->  TO_NCHAR(x)
//   CAST(x AS NVARCHAR2(n))                      ->  CAST(x AS VARCHAR2(n))
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace ADODB
{
    internal static class SqlRewriter
    {
        #region Patterns
        private static readonly Regex m_rxFunction = new Regex(@"\b(LISTAGG|TO_NCHAR|TO_CHAR)\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxWithinGroup = new Regex(@"\G\s*WITHIN\s+GROUP\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxReturning = new Regex(@"\bRETURNING\s+([\w.]+)\s+INTO\s+(\?|\w+)", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxNVarchar2 = new Regex(@"\bAS\s+NVARCHAR2\s*\(", RegexOptions.IgnoreCase);
        #endregion

        #region Rewrite
        // p_iReturning: position (0-based, among the `?` markers) of the marker of RETURNING … INTO ?, else -1.
        internal static string Rewrite(string p_strSql, out int p_iReturning)
        {
            p_iReturning = -1;
            if (string.IsNullOrEmpty(p_strSql))
                return p_strSql;

            string l_strSql = p_strSql;
            int l_iStart = 0;
            while (true)
            {
                string l_strMask = m_Mask(l_strSql);
                Match l_oMatch = m_rxFunction.Match(l_strMask, l_iStart);
                if (!l_oMatch.Success)
                    break;
                int l_iOpen = l_oMatch.Index + l_oMatch.Length - 1;
                int l_iClose = m_FindClose(l_strMask, l_iOpen);
                if (l_iClose < 0)
                    break;
                List<string> l_lstArgs = m_SplitArgs(l_strSql, l_strMask, l_iOpen + 1, l_iClose);
                string l_strName = l_oMatch.Groups[1].Value.ToUpperInvariant();
                string l_strNew = null;
                int l_iEnd = l_iClose + 1;

                if (l_strName == "LISTAGG")
                {
                    string l_strOrder = "";
                    Match l_oWithin = m_rxWithinGroup.Match(l_strMask, l_iEnd);
                    if (l_oWithin.Success)
                    {
                        int l_iWithinOpen = l_oWithin.Index + l_oWithin.Length - 1;
                        int l_iWithinClose = m_FindClose(l_strMask, l_iWithinOpen);
                        if (l_iWithinClose > 0)
                        {
                            l_strOrder = " " + l_strSql.Substring(l_iWithinOpen + 1, l_iWithinClose - l_iWithinOpen - 1).Trim();
                            l_iEnd = l_iWithinClose + 1;
                        }
                    }
                    string l_strSep = l_lstArgs.Count > 1 ? l_lstArgs[1].Trim() : "''";
                    if (l_strSep.StartsWith("N'", StringComparison.OrdinalIgnoreCase))
                        l_strSep = l_strSep.Substring(1);
                    l_strNew = "GROUP_CONCAT(" + l_lstArgs[0] + l_strOrder + " SEPARATOR " + l_strSep + ")";
                }
                else if (l_strName == "TO_NCHAR" && l_lstArgs.Count == 2 && string.Equals(l_lstArgs[1].Trim(), "'TM'", StringComparison.OrdinalIgnoreCase))
                {
                    l_strNew = "TO_NCHAR(" + l_lstArgs[0] + ")";
                }
                else if (l_strName == "TO_CHAR" && l_lstArgs.Count == 1)
                {
                    l_strNew = "TO_NCHAR(" + l_lstArgs[0] + ")";
                }

                if (l_strNew == null)
                {
                    l_iStart = l_iOpen + 1;
                    continue;
                }
                l_strSql = l_strSql.Substring(0, l_oMatch.Index) + l_strNew + l_strSql.Substring(l_iEnd);
                l_iStart = l_oMatch.Index;
            }

            // CAST(x AS NVARCHAR2(n))
            l_strSql = m_ReplaceInCode(l_strSql, m_rxNVarchar2, m => "AS VARCHAR2(");

            // RETURNING col INTO ? / var
            while (true)
            {
                string l_strMask = m_Mask(l_strSql);
                Match l_oMatch = m_rxReturning.Match(l_strMask);
                if (!l_oMatch.Success)
                    break;
                string l_strTarget = l_oMatch.Groups[2].Value;
                string l_strNew;
                if (l_strTarget == "?")
                {
                    p_iReturning = m_CountMarkers(l_strMask, l_oMatch.Index);
                    l_strNew = "RETURNING " + l_oMatch.Groups[1].Value;
                }
                else
                {
                    l_strNew = ";\r\n" + l_strTarget + " := LAST_INSERT_ID()";
                }
                l_strSql = l_strSql.Substring(0, l_oMatch.Index) + l_strNew + l_strSql.Substring(l_oMatch.Index + l_oMatch.Length);
                if (l_strTarget == "?")
                    break;
            }
            return l_strSql;
        }
        #endregion

        #region Helpers
        // Same length as p_strSql, with the contents of quoted strings and identifiers blanked out.
        private static string m_Mask(string p_strSql)
        {
            StringBuilder l_sbMask = new StringBuilder(p_strSql);
            char l_cQuote = '\0';
            for (int l_iPos = 0; l_iPos < p_strSql.Length; l_iPos++)
            {
                char l_c = p_strSql[l_iPos];
                if (l_cQuote != '\0')
                {
                    if (l_c == l_cQuote)
                        l_cQuote = '\0';
                    else
                        l_sbMask[l_iPos] = ' ';
                }
                else if (l_c == '\'' || l_c == '"')
                {
                    l_cQuote = l_c;
                }
            }
            return l_sbMask.ToString();
        }

        private static int m_FindClose(string p_strMask, int p_iOpen)
        {
            int l_iDepth = 0;
            for (int l_iPos = p_iOpen; l_iPos < p_strMask.Length; l_iPos++)
            {
                if (p_strMask[l_iPos] == '(')
                    l_iDepth++;
                else if (p_strMask[l_iPos] == ')' && --l_iDepth == 0)
                    return l_iPos;
            }
            return -1;
        }

        private static List<string> m_SplitArgs(string p_strSql, string p_strMask, int p_iStart, int p_iEnd)
        {
            List<string> l_lstArgs = new List<string>();
            int l_iDepth = 0;
            int l_iArg = p_iStart;
            for (int l_iPos = p_iStart; l_iPos < p_iEnd; l_iPos++)
            {
                char l_c = p_strMask[l_iPos];
                if (l_c == '(')
                    l_iDepth++;
                else if (l_c == ')')
                    l_iDepth--;
                else if (l_c == ',' && l_iDepth == 0)
                {
                    l_lstArgs.Add(p_strSql.Substring(l_iArg, l_iPos - l_iArg));
                    l_iArg = l_iPos + 1;
                }
            }
            l_lstArgs.Add(p_strSql.Substring(l_iArg, p_iEnd - l_iArg));
            return l_lstArgs;
        }

        private static int m_CountMarkers(string p_strMask, int p_iEnd)
        {
            int l_iCount = 0;
            for (int l_iPos = 0; l_iPos < p_iEnd; l_iPos++)
                if (p_strMask[l_iPos] == '?')
                    l_iCount++;
            return l_iCount;
        }

        private static string m_ReplaceInCode(string p_strSql, Regex p_rx, MatchEvaluator p_fEval)
        {
            string l_strMask = m_Mask(p_strSql);
            StringBuilder l_sbSql = new StringBuilder(p_strSql);
            MatchCollection l_oMatches = p_rx.Matches(l_strMask);
            for (int l_iMatch = l_oMatches.Count - 1; l_iMatch >= 0; l_iMatch--)
            {
                Match l_oMatch = l_oMatches[l_iMatch];
                l_sbSql.Remove(l_oMatch.Index, l_oMatch.Length).Insert(l_oMatch.Index, p_fEval(l_oMatch));
            }
            return l_sbSql.ToString();
        }
        #endregion
    }
}

// Stand-in for Microsoft ADO (COM, ADODB): the Oracle provider ran the parts' Oracle SQL as written; MariaDB in
// sql_mode=ORACLE runs most of it. The few constructs it cannot run are rewritten here, before execution, and nowhere
// else (the Oracle functions MariaDB lacks are stored functions in db/oracle_compat.sql):
//   LISTAGG(x, sep) [WITHIN GROUP (ORDER BY o)]  ->  GROUP_CONCAT(x [ORDER BY o] SEPARATOR sep)
//   INSERT … RETURNING col INTO ?                ->  INSERT … RETURNING col (the row fills the output parameter)
//   INSERT … RETURNING col INTO var  (in a block) ->  INSERT …; var := LAST_INSERT_ID()
//   TO_NCHAR(x, 'TM')                            ->  TO_NCHAR(x)
//   TO_CHAR(x)  (one argument: a number)         ->  TO_NCHAR(x)
//   CAST(x AS NVARCHAR2(n))                      ->  CAST(x AS VARCHAR2(n))
//   d + n / d - n  (a date d: SYSDATE, CURRENT_DATE or a ...DATE... column; n days)  ->  d + INTERVAL n DAY / d - INTERVAL n DAY
//   ALTER SESSION SET NLS_NUMERIC_CHARACTERS = '.…' ->  nothing to run (MariaDB's decimal separator is '.')
//   ALTER SESSION SET "_optimizer_push_pred_cost_based" = FALSE  ->  nothing to run (an Oracle optimizer setting)
//   'a' + ? + 'b'  (SQL Server's concatenation of strings)  ->  CONCAT('a', ?, 'b')
// and, of the SQL Server forms (DsnFiType 1), the drop of a trigger where it exists:
//   if exists (select 1 from sysobjects where id = object_id('X') and type = 'TR') BEGIN drop trigger X END
//                                                ->  DROP TRIGGER IF EXISTS X
// and the drop of a procedure where it exists:
//   IF EXISTS (SELECT name FROM sysobjects WHERE name = N'X' AND type = 'P') BEGIN DROP PROCEDURE X END
//                                                ->  DROP PROCEDURE IF EXISTS X
// and the grant of a procedure, which MariaDB names as one:
//   GRANT EXECUTE ON X TO u                      ->  GRANT EXECUTE ON PROCEDURE X TO u
// and the ORDER BY of a UNION, whose columns MariaDB takes without their table:
//   … UNION … ORDER BY t.a ASC, t.b              ->  … UNION … ORDER BY a ASC, b
// and the scalar subqueries over a derived table whose selects refer to the outer query (Oracle resolves them,
// MariaDB answers "Unknown column"):
//   (SELECT COUNT(*) FROM (SELECT c FROM … WHERE … GROUP BY c) t)
//                          ->  (SELECT COUNT(DISTINCT c) + COUNT(DISTINCT CASE WHEN c IS NULL THEN 1 END) FROM … WHERE …)
//   (SELECT MIN(f(c)) FROM (SELECT e1 AS c FROM … UNION ALL SELECT e2 FROM …) t)
//                          ->  LEAST(COALESCE(v1, v2), COALESCE(v2, v1)), vi = (SELECT MIN(f(ei)) FROM …)
//                              (vi = (SELECT f(ei) FROM …) where ei is itself an aggregate; MAX: GREATEST)
//   UPDATE t SET (c1, c2) = (SELECT e1, e2 FROM …)  ->  UPDATE t SET c1 = (SELECT e1 FROM …), c2 = (SELECT e2 FROM …)
//   other scalar subqueries over one derived table: the equalities of its WHERE between one of its tables and the
//   outer query leave the derived table for the WHERE of the subquery (the inner column joins the select list and the
//   GROUP BY), e.g.
//   (SELECT LISTAGG(t.c, s) FROM (SELECT x.c FROM x WHERE x.id = o.id GROUP BY x.c) t)
//                          ->  (SELECT GROUP_CONCAT(t.c SEPARATOR s) FROM (SELECT x.c, x.id AS CORR__1 FROM x
//                               GROUP BY x.c, x.id) t WHERE t.CORR__1 = o.id)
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
        private static readonly Regex m_rxConcatMarker = new Regex(@"(N?'[^']*')\s*\+\s*\?\s*\+\s*(N?'[^']*')", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxDateDays = new Regex(@"\b((?:\w+\.)?\w*DATE\w*)\s*([+-])\s*(\d+)\b(?!\s*\.)", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxDropTrigger = new Regex(@"^\s*IF\s+EXISTS\s*\(\s*SELECT\s+1\s+FROM\s+sysobjects\s+WHERE\s+id\s*=\s*object_id\s*\(\s*'(\w+)'\s*\)\s+AND\s+type\s*=\s*'TR'\s*\)\s*BEGIN\s+DROP\s+TRIGGER\s+\1\s+END\s*$", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxDropProcedure = new Regex(@"^\s*IF\s+EXISTS\s*\(\s*SELECT\s+name\s+FROM\s+sysobjects\s+WHERE\s+name\s*=\s*N?'(\w+)'\s+AND\s+type\s*=\s*'P'\s*\)\s*BEGIN\s+DROP\s+PROCEDURE\s+\1\s+END\s*$", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxGrantExecute = new Regex(@"^\s*GRANT\s+EXECUTE\s+ON\s+(?!(?:PROCEDURE|FUNCTION|PACKAGE)\s)(?=\w+\s+TO\s)", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxQualifiedColumn = new Regex(@"\b\w+\.(\w+)\b");
        private static readonly Regex m_rxAlterSession = new Regex(@"^\s*ALTER\s+SESSION\s+SET\s+(NLS_NUMERIC_CHARACTERS\s*=\s*'\.[^']?'|""_optimizer_push_pred_cost_based""\s*=\s*FALSE)\s*;?\s*$", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxScalarAggregate = new Regex(@"\(\s*SELECT\s+(COUNT|MIN|MAX)\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxFromDerived = new Regex(@"\G\s*FROM\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxAliasClose = new Regex(@"\G\s*(?:AS\s+)?\w+\s*\)", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxKeyword = new Regex(@"\b(SELECT|FROM|UNION\s+ALL|UNION|GROUP\s+BY|HAVING|ORDER\s+BY)\b", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxAggregateCall = new Regex(@"^\s*(MIN|MAX|SUM|COUNT|AVG)\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxRowSet = new Regex(@"^\s*UPDATE\s+\w+\s+SET\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxEqualsSelect = new Regex(@"\G\s*=\s*\(\s*SELECT\b", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxScalarSelect = new Regex(@"\(\s*SELECT\b", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxDerivedAlias = new Regex(@"\G\s*(?:AS\s+)?(\w+)\s*(?:\bWHERE\b(.*))?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex m_rxWhereGroupBy = new Regex(@"\b(WHERE|GROUP\s+BY|HAVING|ORDER\s+BY|UNION|CONNECT\s+BY|START\s+WITH)\b", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxTopOr = new Regex(@"\bOR\b", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxAnd = new Regex(@"\bAND\b", RegexOptions.IgnoreCase);
        private static readonly Regex m_rxColumnEquality = new Regex(@"^\s*(\w+)\.(\w+)\s*=\s*(\w+)\.(\w+)\s*$");
        private static readonly Regex m_rxTableEntry = new Regex(@"^\s*(\w+)(?:\s+(?:AS\s+)?(\w+))?\s*$", RegexOptions.IgnoreCase);
        #endregion

        #region Rewrite
        // p_iReturning: position (0-based, among the `?` markers) of the marker of RETURNING … INTO ?, else -1.
        // Returns null for a statement that has nothing to do on MariaDB.
        internal static string Rewrite(string p_strSql, out int p_iReturning)
        {
            p_iReturning = -1;
            if (string.IsNullOrEmpty(p_strSql))
                return p_strSql;
            if (m_rxAlterSession.IsMatch(p_strSql))
                return null;
            Match l_oDropTrigger = m_rxDropTrigger.Match(p_strSql);
            if (l_oDropTrigger.Success)
                return "DROP TRIGGER IF EXISTS " + l_oDropTrigger.Groups[1].Value;
            Match l_oDropProcedure = m_rxDropProcedure.Match(p_strSql);
            if (l_oDropProcedure.Success)
                return "DROP PROCEDURE IF EXISTS " + l_oDropProcedure.Groups[1].Value;
            Match l_oGrantExecute = m_rxGrantExecute.Match(p_strSql);
            if (l_oGrantExecute.Success)
                return l_oGrantExecute.Value + "PROCEDURE " + p_strSql.Substring(l_oGrantExecute.Length);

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

            // a string + ? + a string
            l_strSql = m_ReplaceInCode(l_strSql, m_rxConcatMarker, m => "CONCAT(" + l_strSql.Substring(m.Groups[1].Index, m.Groups[1].Length) + ", ?, " + l_strSql.Substring(m.Groups[2].Index, m.Groups[2].Length) + ")");

            // a date ± a number of days
            l_strSql = m_ReplaceInCode(l_strSql, m_rxDateDays, m => m.Groups[1].Value + " " + m.Groups[2].Value + " INTERVAL " + m.Groups[3].Value + " DAY");

            // Scalar subqueries over correlated derived tables
            l_iStart = 0;
            while (true)
            {
                string l_strMask = m_Mask(l_strSql);
                Match l_oMatch = m_rxScalarAggregate.Match(l_strMask, l_iStart);
                if (!l_oMatch.Success)
                    break;
                int l_iEnd;
                string l_strNew = m_RewriteScalarAggregate(l_strSql, l_strMask, l_oMatch, out l_iEnd);
                if (l_strNew == null)
                {
                    l_iStart = l_oMatch.Index + 1;
                    continue;
                }
                l_strSql = l_strSql.Substring(0, l_oMatch.Index) + l_strNew + l_strSql.Substring(l_iEnd);
                l_iStart = l_oMatch.Index + 1;
            }

            // UPDATE … SET (columns) = (SELECT values FROM …)
            Match l_oRowSet = m_rxRowSet.Match(m_Mask(l_strSql));
            if (l_oRowSet.Success)
            {
                string l_strNew = m_SplitRowSet(l_strSql, l_oRowSet.Index + l_oRowSet.Length - 1);
                if (l_strNew != null)
                    l_strSql = l_strNew;
            }

            // Other scalar subqueries over one correlated derived table
            l_iStart = 0;
            while (true)
            {
                string l_strMask = m_Mask(l_strSql);
                Match l_oMatch = m_rxScalarSelect.Match(l_strMask, l_iStart);
                if (!l_oMatch.Success)
                    break;
                int l_iClose = m_FindClose(l_strMask, l_oMatch.Index);
                string l_strNew = l_iClose < 0 ? null : m_LiftCorrelation(l_strSql.Substring(l_oMatch.Index, l_iClose + 1 - l_oMatch.Index));
                if (l_strNew != null)
                    l_strSql = l_strSql.Substring(0, l_oMatch.Index) + l_strNew + l_strSql.Substring(l_iClose + 1);
                l_iStart = l_oMatch.Index + 1;
            }

            // ORDER BY of a UNION
            l_strSql = m_UnionOrderBy(l_strSql);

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

        #region UNION
        // SELECT … UNION … ORDER BY t.a, t.b -> SELECT … UNION … ORDER BY a, b: the ORDER BY of a UNION names the columns of
        // its result.
        private static string m_UnionOrderBy(string p_strSql)
        {
            List<Match> l_lstKeywords = m_KeywordsAtTop(m_Mask(p_strSql), 0, p_strSql.Length);
            Match l_oOrderBy = l_lstKeywords.Count > 0 ? l_lstKeywords[l_lstKeywords.Count - 1] : null;
            if (l_oOrderBy == null || p_strSql.Substring(0, l_lstKeywords[0].Index).Trim() != "" ||
                !Regex.IsMatch(l_oOrderBy.Value, @"^ORDER\s+BY$", RegexOptions.IgnoreCase) ||
                !l_lstKeywords.Exists(k => k.Value.StartsWith("UNION", StringComparison.OrdinalIgnoreCase)))
                return p_strSql;
            int l_iItems = l_oOrderBy.Index + l_oOrderBy.Length;
            return p_strSql.Substring(0, l_iItems) + m_ReplaceInCode(p_strSql.Substring(l_iItems), m_rxQualifiedColumn, m => m.Groups[1].Value);
        }
        #endregion

        #region Correlated derived tables
        // p_oMatch: "(SELECT COUNT(" / "(SELECT MIN(" / "(SELECT MAX(" at the start of a scalar subquery. Returns its
        // MariaDB form and the end of the subquery (after its closing parenthesis), or null where the subquery has
        // another shape.
        private static string m_RewriteScalarAggregate(string p_strSql, string p_strMask, Match p_oMatch, out int p_iEnd)
        {
            p_iEnd = -1;
            string l_strAggregate = p_oMatch.Groups[1].Value.ToUpperInvariant();
            int l_iArgOpen = p_oMatch.Index + p_oMatch.Length - 1;
            int l_iArgClose = m_FindClose(p_strMask, l_iArgOpen);
            if (l_iArgClose < 0)
                return null;
            string l_strArg = p_strSql.Substring(l_iArgOpen + 1, l_iArgClose - l_iArgOpen - 1);
            Match l_oFrom = m_rxFromDerived.Match(p_strMask, l_iArgClose + 1);
            if (!l_oFrom.Success)
                return null;
            int l_iDerivedOpen = l_oFrom.Index + l_oFrom.Length - 1;
            int l_iDerivedClose = m_FindClose(p_strMask, l_iDerivedOpen);
            if (l_iDerivedClose < 0)
                return null;
            Match l_oAlias = m_rxAliasClose.Match(p_strMask, l_iDerivedClose + 1);
            if (!l_oAlias.Success)
                return null;
            p_iEnd = l_oAlias.Index + l_oAlias.Length;

            List<string> l_lstBranches = m_SplitUnionAll(p_strSql, p_strMask, l_iDerivedOpen + 1, l_iDerivedClose);
            if (l_lstBranches == null)
                return null;

            if (l_strAggregate == "COUNT")
            {
                // COUNT(*) of the groups of one column: the distinct values, and one more for the NULL group.
                if (l_strArg.Trim() != "*" || l_lstBranches.Count != 1)
                    return null;
                string l_strItem, l_strFrom, l_strGroupBy;
                if (!m_SplitSelect(l_lstBranches[0], out l_strItem, out l_strFrom, out l_strGroupBy) || l_strGroupBy == null)
                    return null;
                string l_strColumn = l_strItem.Trim();
                if (!string.Equals(l_strColumn, l_strGroupBy.Trim(), StringComparison.OrdinalIgnoreCase) || !Regex.IsMatch(l_strColumn, @"^[\w.]+$"))
                    return null;
                return "(SELECT COUNT(DISTINCT " + l_strColumn + ") + COUNT(DISTINCT CASE WHEN " + l_strColumn + " IS NULL THEN 1 END) FROM " + l_strFrom + ")";
            }

            // MIN / MAX over a UNION ALL: one scalar subquery per branch, the least / greatest of those not NULL.
            if (l_lstBranches.Count < 2 || m_Mask(l_strArg).IndexOf('?') >= 0)
                return null;
            string l_strColumnName = null;
            List<string> l_lstValues = new List<string>();
            foreach (string l_strBranch in l_lstBranches)
            {
                string l_strItem, l_strFrom, l_strGroupBy;
                if (m_Mask(l_strBranch).IndexOf('?') >= 0 || !m_SplitSelect(l_strBranch, out l_strItem, out l_strFrom, out l_strGroupBy) || l_strGroupBy != null)
                    return null;
                string l_strAs;
                string l_strExpr = m_SplitAlias(l_strItem, out l_strAs);
                if (l_strColumnName == null)
                {
                    l_strColumnName = l_strAs;
                    if (l_strColumnName == null)
                        return null;
                }
                string l_strValue = Regex.Replace(l_strArg, @"(?<![\w.])(?:\w+\.)?" + Regex.Escape(l_strColumnName) + @"(?!\w)", m => "(" + l_strExpr + ")", RegexOptions.IgnoreCase);
                if (m_IsAggregateCall(l_strExpr))
                    l_lstValues.Add("(SELECT " + l_strValue + " FROM " + l_strFrom + ")");
                else
                    l_lstValues.Add("(SELECT " + l_strAggregate + "(" + l_strValue + ") FROM " + l_strFrom + ")");
            }
            List<string> l_lstChoices = new List<string>();
            for (int l_iFirst = 0; l_iFirst < l_lstValues.Count; l_iFirst++)
            {
                List<string> l_lstOrder = new List<string>();
                for (int l_iValue = 0; l_iValue < l_lstValues.Count; l_iValue++)
                    l_lstOrder.Add(l_lstValues[(l_iFirst + l_iValue) % l_lstValues.Count]);
                l_lstChoices.Add("COALESCE(" + string.Join(", ", l_lstOrder) + ")");
            }
            return (l_strAggregate == "MIN" ? "LEAST(" : "GREATEST(") + string.Join(", ", l_lstChoices) + ")";
        }

        // p_iOpen: the parenthesis of "SET (c1, c2, …) = (SELECT e1, e2, … FROM …)". Returns the statement with one
        // assignment per column, or null where the subquery holds markers or the lists do not match.
        private static string m_SplitRowSet(string p_strSql, int p_iOpen)
        {
            string l_strMask = m_Mask(p_strSql);
            int l_iClose = m_FindClose(l_strMask, p_iOpen);
            if (l_iClose < 0)
                return null;
            Match l_oSelect = m_rxEqualsSelect.Match(l_strMask, l_iClose + 1);
            if (!l_oSelect.Success)
                return null;
            int l_iSubOpen = l_strMask.IndexOf('(', l_oSelect.Index);
            int l_iSubClose = m_FindClose(l_strMask, l_iSubOpen);
            if (l_iSubClose < 0 || l_strMask.IndexOf('?', l_iSubOpen, l_iSubClose - l_iSubOpen) >= 0)
                return null;
            List<Match> l_lstKeywords = m_KeywordsAtTop(l_strMask, l_iSubOpen + 1, l_iSubClose);
            if (l_lstKeywords.Count < 2 || !l_lstKeywords[1].Value.Equals("FROM", StringComparison.OrdinalIgnoreCase))
                return null;
            int l_iItems = l_lstKeywords[0].Index + l_lstKeywords[0].Length;
            List<string> l_lstColumns = m_SplitArgs(p_strSql, l_strMask, p_iOpen + 1, l_iClose);
            List<string> l_lstValues = m_SplitArgs(p_strSql, l_strMask, l_iItems, l_lstKeywords[1].Index);
            if (l_lstColumns.Count != l_lstValues.Count)
                return null;
            string l_strFrom = p_strSql.Substring(l_lstKeywords[1].Index, l_iSubClose - l_lstKeywords[1].Index);
            List<string> l_lstAssignments = new List<string>();
            for (int i = 0; i < l_lstColumns.Count; i++)
                l_lstAssignments.Add(l_lstColumns[i].Trim() + " = (SELECT " + l_lstValues[i].Trim() + " " + l_strFrom.Trim() + ")");
            return p_strSql.Substring(0, p_iOpen) + string.Join(", ", l_lstAssignments) + p_strSql.Substring(l_iSubClose + 1);
        }

        // p_strSubquery: "(SELECT … FROM (SELECT items FROM tables [WHERE w] [GROUP BY g]) alias [WHERE v])". Returns it with the
        // equalities of w between a column of tables and a column of the outer query moved out of the derived table,
        // or null where it has another shape, holds markers or no such equality.
        private static string m_LiftCorrelation(string p_strSubquery)
        {
            string l_strMask = m_Mask(p_strSubquery);
            if (l_strMask.IndexOf('?') >= 0)
                return null;
            List<Match> l_lstKeywords = m_KeywordsAtTop(l_strMask, 1, l_strMask.Length - 1);
            if (l_lstKeywords.Count != 2 || !l_lstKeywords[1].Value.Equals("FROM", StringComparison.OrdinalIgnoreCase))
                return null;
            Match l_oFrom = m_rxFromDerived.Match(l_strMask, l_lstKeywords[1].Index);
            if (!l_oFrom.Success)
                return null;
            int l_iDerivedOpen = l_oFrom.Index + l_oFrom.Length - 1;
            int l_iDerivedClose = m_FindClose(l_strMask, l_iDerivedOpen);
            if (l_iDerivedClose < 0)
                return null;
            Match l_oAlias = m_rxDerivedAlias.Match(l_strMask.Substring(0, l_strMask.Length - 1), l_iDerivedClose + 1);
            if (!l_oAlias.Success)
                return null;
            string l_strAlias = l_oAlias.Groups[1].Value;
            string l_strOuterWhere = l_oAlias.Groups[2].Success ? p_strSubquery.Substring(l_oAlias.Groups[2].Index, l_oAlias.Groups[2].Length).Trim() : "";

            // The derived select: SELECT items FROM tables [WHERE w] [GROUP BY g]
            string l_strDerived = p_strSubquery.Substring(l_iDerivedOpen + 1, l_iDerivedClose - l_iDerivedOpen - 1);
            string l_strDerivedMask = m_Mask(l_strDerived);
            List<Match> l_lstDerivedKeywords = m_KeywordsAtTop(l_strDerivedMask, 0, l_strDerivedMask.Length);
            if (l_lstDerivedKeywords.Count < 2 || !l_lstDerivedKeywords[0].Value.Equals("SELECT", StringComparison.OrdinalIgnoreCase) ||
                !l_lstDerivedKeywords[1].Value.Equals("FROM", StringComparison.OrdinalIgnoreCase) || l_strDerived.Substring(0, l_lstDerivedKeywords[0].Index).Trim() != "")
                return null;
            int l_iItems = l_lstDerivedKeywords[0].Index + l_lstDerivedKeywords[0].Length;
            string l_strItems = l_strDerived.Substring(l_iItems, l_lstDerivedKeywords[1].Index - l_iItems);
            int l_iTables = l_lstDerivedKeywords[1].Index + l_lstDerivedKeywords[1].Length;
            string l_strTables = null, l_strWhere = null, l_strGroupBy = null;
            int l_iPart = l_iTables;
            string l_strPart = "FROM";
            foreach (Match l_oKeyword in m_TopMatches(m_rxWhereGroupBy, l_strDerivedMask, l_iTables, l_strDerivedMask.Length))
            {
                string l_strText = l_strDerived.Substring(l_iPart, l_oKeyword.Index - l_iPart);
                if (l_strPart == "FROM")
                    l_strTables = l_strText;
                else if (l_strPart == "WHERE" && l_strGroupBy == null)
                    l_strWhere = l_strText;
                else
                    return null;
                l_strPart = Regex.Replace(l_oKeyword.Value.ToUpperInvariant(), @"\s+", " ");
                if (l_strPart != "WHERE" && l_strPart != "GROUP BY")
                    return null;
                l_iPart = l_oKeyword.Index + l_oKeyword.Length;
            }
            string l_strLast = l_strDerived.Substring(l_iPart);
            if (l_strPart == "FROM")
                l_strTables = l_strLast;
            else if (l_strPart == "WHERE")
                l_strWhere = l_strLast;
            else
                l_strGroupBy = l_strLast;
            if (l_strWhere == null || l_strTables == null)
                return null;

            // The tables of the derived select (plain names, with or without alias)
            HashSet<string> l_setInner = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (string l_strEntry in m_SplitArgs(l_strTables, m_Mask(l_strTables), 0, l_strTables.Length))
            {
                Match l_oEntry = m_rxTableEntry.Match(l_strEntry);
                if (!l_oEntry.Success)
                    return null;
                l_setInner.Add(l_oEntry.Groups[2].Success ? l_oEntry.Groups[2].Value : l_oEntry.Groups[1].Value);
            }

            // The conjuncts of w: the equalities inner column = outer column leave the derived table
            string l_strWhereMask = m_Mask(l_strWhere);
            if (m_TopMatches(m_rxTopOr, l_strWhereMask, 0, l_strWhereMask.Length).Count > 0)
                return null;
            List<string> l_lstConjuncts = new List<string>();
            int l_iConjunct = 0;
            foreach (Match l_oAnd in m_TopMatches(m_rxAnd, l_strWhereMask, 0, l_strWhereMask.Length))
            {
                l_lstConjuncts.Add(l_strWhere.Substring(l_iConjunct, l_oAnd.Index - l_iConjunct));
                l_iConjunct = l_oAnd.Index + l_oAnd.Length;
            }
            l_lstConjuncts.Add(l_strWhere.Substring(l_iConjunct));

            List<string> l_lstKept = new List<string>();
            List<string> l_lstColumns = new List<string>();
            List<string> l_lstLifted = new List<string>();
            foreach (string l_strConjunct in l_lstConjuncts)
            {
                Match l_oEquality = m_rxColumnEquality.Match(l_strConjunct);
                bool l_bLeftInner = l_oEquality.Success && l_setInner.Contains(l_oEquality.Groups[1].Value);
                bool l_bRightInner = l_oEquality.Success && l_setInner.Contains(l_oEquality.Groups[3].Value);
                if (l_bLeftInner == l_bRightInner)
                {
                    l_lstKept.Add(l_strConjunct.Trim());
                    continue;
                }
                string l_strInner = l_bLeftInner ? l_oEquality.Groups[1].Value + "." + l_oEquality.Groups[2].Value : l_oEquality.Groups[3].Value + "." + l_oEquality.Groups[4].Value;
                string l_strOuter = l_bLeftInner ? l_oEquality.Groups[3].Value + "." + l_oEquality.Groups[4].Value : l_oEquality.Groups[1].Value + "." + l_oEquality.Groups[2].Value;
                string l_strName = "CORR__" + (l_lstColumns.Count + 1).ToString();
                l_lstColumns.Add(l_strInner + " AS " + l_strName);
                l_lstLifted.Add(l_strAlias + "." + l_strName + " = " + l_strOuter);
                if (l_strGroupBy != null)
                    l_strGroupBy = l_strGroupBy.TrimEnd() + ", " + l_strInner;
            }
            if (l_lstLifted.Count == 0)
                return null;

            return p_strSubquery.Substring(0, l_iDerivedOpen + 1) +
                   "SELECT " + l_strItems.Trim() + ", " + string.Join(", ", l_lstColumns) + " FROM " + l_strTables.Trim() +
                   (l_lstKept.Count > 0 ? " WHERE " + string.Join(" AND ", l_lstKept) : "") +
                   (l_strGroupBy != null ? " GROUP BY " + l_strGroupBy.Trim() : "") +
                   ") " + l_strAlias + " WHERE " + (l_strOuterWhere != "" ? "(" + l_strOuterWhere + ") AND " : "") + string.Join(" AND ", l_lstLifted) + ")";
        }

        // The matches of p_rx outside parentheses between p_iStart and p_iEnd.
        private static List<Match> m_TopMatches(Regex p_rx, string p_strMask, int p_iStart, int p_iEnd)
        {
            List<Match> l_lstMatches = new List<Match>();
            int l_iDepth = 0;
            int l_iPos = p_iStart;
            foreach (Match l_oMatch in p_rx.Matches(p_strMask.Substring(0, p_iEnd), p_iStart))
            {
                for (; l_iPos < l_oMatch.Index; l_iPos++)
                {
                    if (p_strMask[l_iPos] == '(')
                        l_iDepth++;
                    else if (p_strMask[l_iPos] == ')')
                        l_iDepth--;
                }
                if (l_iDepth == 0)
                    l_lstMatches.Add(l_oMatch);
            }
            return l_lstMatches;
        }

        // The SELECTs of a UNION ALL between p_iStart and p_iEnd (one where there is no UNION); null where a plain UNION
        // stands there.
        private static List<string> m_SplitUnionAll(string p_strSql, string p_strMask, int p_iStart, int p_iEnd)
        {
            List<string> l_lstBranches = new List<string>();
            int l_iBranch = p_iStart;
            foreach (Match l_oKeyword in m_KeywordsAtTop(p_strMask, p_iStart, p_iEnd))
            {
                string l_strKeyword = Regex.Replace(l_oKeyword.Value.ToUpperInvariant(), @"\s+", " ");
                if (l_strKeyword == "UNION")
                    return null;
                if (l_strKeyword == "UNION ALL")
                {
                    l_lstBranches.Add(p_strSql.Substring(l_iBranch, l_oKeyword.Index - l_iBranch));
                    l_iBranch = l_oKeyword.Index + l_oKeyword.Length;
                }
            }
            l_lstBranches.Add(p_strSql.Substring(l_iBranch, p_iEnd - l_iBranch));
            return l_lstBranches;
        }

        // SELECT item FROM … [GROUP BY column]: false where the select has another shape (several items, DISTINCT,
        // HAVING, ORDER BY, several GROUP BY columns).
        private static bool m_SplitSelect(string p_strSelect, out string p_strItem, out string p_strFrom, out string p_strGroupBy)
        {
            p_strItem = p_strFrom = p_strGroupBy = null;
            string l_strMask = m_Mask(p_strSelect);
            List<Match> l_lstKeywords = m_KeywordsAtTop(l_strMask, 0, l_strMask.Length);
            if (l_lstKeywords.Count < 2 || l_lstKeywords.Count > 3 || p_strSelect.Substring(0, l_lstKeywords[0].Index).Trim() != "")
                return false;
            if (!l_lstKeywords[0].Value.Equals("SELECT", StringComparison.OrdinalIgnoreCase) || !l_lstKeywords[1].Value.Equals("FROM", StringComparison.OrdinalIgnoreCase))
                return false;
            int l_iItem = l_lstKeywords[0].Index + l_lstKeywords[0].Length;
            p_strItem = p_strSelect.Substring(l_iItem, l_lstKeywords[1].Index - l_iItem);
            if (m_SplitArgs(p_strItem, m_Mask(p_strItem), 0, p_strItem.Length).Count != 1 || Regex.IsMatch(p_strItem, @"^\s*(DISTINCT|ALL)\b", RegexOptions.IgnoreCase))
                return false;
            int l_iFrom = l_lstKeywords[1].Index + l_lstKeywords[1].Length;
            if (l_lstKeywords.Count == 2)
            {
                p_strFrom = p_strSelect.Substring(l_iFrom);
                return true;
            }
            if (!Regex.IsMatch(l_lstKeywords[2].Value, @"^GROUP\s+BY$", RegexOptions.IgnoreCase))
                return false;
            p_strFrom = p_strSelect.Substring(l_iFrom, l_lstKeywords[2].Index - l_iFrom);
            p_strGroupBy = p_strSelect.Substring(l_lstKeywords[2].Index + l_lstKeywords[2].Length);
            return p_strGroupBy.IndexOf(',') < 0;
        }

        // expr [AS] name -> expr, name; a plain [table.]column -> itself, column; an expression without a name -> itself, null.
        private static string m_SplitAlias(string p_strItem, out string p_strName)
        {
            string l_strItem = p_strItem.Trim();
            Match l_oAlias = Regex.Match(l_strItem, @"^(.*?[)\w'])\s+(?:AS\s+)?(\w+)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (l_oAlias.Success && !l_oAlias.Groups[2].Value.Equals("END", StringComparison.OrdinalIgnoreCase) && m_FindClose("(" + m_Mask(l_oAlias.Groups[1].Value) + ")", 0) == l_oAlias.Groups[1].Value.Length + 1)
            {
                p_strName = l_oAlias.Groups[2].Value;
                return l_oAlias.Groups[1].Value;
            }
            Match l_oColumn = Regex.Match(l_strItem, @"^(?:\w+\.)?(\w+)$");
            p_strName = l_oColumn.Success ? l_oColumn.Groups[1].Value : null;
            return l_strItem;
        }

        // MIN(…), MAX(…), SUM(…), COUNT(…), AVG(…) as the whole expression.
        private static bool m_IsAggregateCall(string p_strExpr)
        {
            string l_strMask = m_Mask(p_strExpr);
            Match l_oCall = m_rxAggregateCall.Match(l_strMask);
            return l_oCall.Success && m_FindClose(l_strMask, l_oCall.Index + l_oCall.Length - 1) == l_strMask.TrimEnd().Length - 1;
        }

        // The keywords of m_rxKeyword outside parentheses between p_iStart and p_iEnd.
        private static List<Match> m_KeywordsAtTop(string p_strMask, int p_iStart, int p_iEnd)
        {
            List<Match> l_lstKeywords = new List<Match>();
            int l_iDepth = 0;
            int l_iPos = p_iStart;
            foreach (Match l_oKeyword in m_rxKeyword.Matches(p_strMask.Substring(0, p_iEnd), p_iStart))
            {
                for (; l_iPos < l_oKeyword.Index; l_iPos++)
                {
                    if (p_strMask[l_iPos] == '(')
                        l_iDepth++;
                    else if (p_strMask[l_iPos] == ')')
                        l_iDepth--;
                }
                if (l_iDepth == 0)
                    l_lstKeywords.Add(l_oKeyword);
            }
            return l_lstKeywords;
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

/*
 * Builds the parameterised INSERT statements that store a notification or a statement row, writes
 * a JSON report object per statement, and looks up an account's bank BIC and owner through ADODB
 * commands. Both SQL builders walk the record's public properties by reflection and skip a fixed
 * set of names. Each supported CLR type maps to an ADODB parameter, and one '?' is emitted per
 * parameter in the same order, because ADODB binds positional placeholders by append order. They
 * then add the fixed VPNAME and LOCALACCOUNTID columns, plus STMTFORMATORI for statements. The new
 * row's id comes back through an OUTPUT clause or a RETURNING INTO clause, chosen by DsnFiType,
 * and the lookup methods reuse the caller's Command by overwriting its CommandText.
 */
using System;
using System.IO;
using System.Collections;
using System.Text;
using System.Reflection;
using ADODB;

using System.Globalization;


namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Fills p_oCmd with one input parameter per stored property of p_oNtf and returns the
        /// matching INSERT text, so the two must be executed together. For a notification with one
        /// non-empty string and one decimal property the text is INSERT INTO
        /// DTSACCTNTF_NOTIFICATION (c1,c2,VPNAME,LOCALACCOUNTID) VALUES (?,?,?,?). It carries
        /// OUTPUT INSERTED.IDNTF before VALUES when DsnFiType is 1, or a trailing RETURNING clause
        /// otherwise.
        /// </summary>
        private string m_GetSqlForNtf(Notification p_oNtf, ref Command p_oCmd, string p_strStmtFormatOri)
        {
            StringBuilder strCmd = new StringBuilder(256);
            StringBuilder strStmtCols = new StringBuilder(256);
            StringBuilder strStmtColVals = new StringBuilder(256);

            // Counts the parameters appended so far and serves as the index of the one just
            // appended, to set its scale and precision; that index matches only when p_oCmd
            // arrives with an empty Parameters collection.
            int nParaCount = 0;
            foreach (PropertyInfo oPropInfo in p_oNtf.GetType().GetProperties())
            {
                if (0 == String.Compare(oPropInfo.Name, "NtfAccountOwner")
                       || 0 == String.Compare(oPropInfo.Name, "NtfBICAccount")
                       || 0 == String.Compare(oPropInfo.Name, "NtfNbrEntry")
                       || 0 == String.Compare(oPropInfo.Name, "Format")
                       || 0 == String.Compare(oPropInfo.Name, "NtfLocalAccountId"))
                {   // These column may be available to DTSACCTSTMT_STATEMENT table.
                    // DTSACCTNTF_NOTIFICATION table doesn't have these columns.
                    continue;
                }

                // The same formatted name is used both as the column in the column list and as the
                // parameter name.
                string columnName = m_FormatSqlNtfColName(oPropInfo.Name);
                if (oPropInfo.PropertyType == typeof(System.String))      // for some reason, the xsd.exe thing thinks we want these to be strings
                {
                    String oVal = (String)oPropInfo.GetValue(p_oNtf);

                    // A null or empty string leaves the column out of the INSERT entirely, so the
                    // table's default or NULL applies; no placeholder or parameter is added
                    // either, which keeps columns, placeholders and parameters aligned.
                    if (String.IsNullOrEmpty(oVal))
                    {
                        continue;
                    }
                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    // The declared adVarWChar size is the string's own length, e.g. 12 for a
                    // 12-character value.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, oVal.Length, oVal));
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                // only optional fields can be null
                else if (oPropInfo.PropertyType == typeof(System.Decimal))
                {
                    // Decimals are always written, zero included, as numeric with precision 19 and
                    // scale 5, set on the parameter after it is appended.
                    Decimal oVal = (Decimal)oPropInfo.GetValue(p_oNtf);

                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, oVal));
                    p_oCmd.Parameters[nParaCount].NumericScale = 5;
                    p_oCmd.Parameters[nParaCount].Precision = 19;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else if (oPropInfo.PropertyType == typeof(System.Boolean))
                {
                    // Booleans are stored as numeric 0 or 1 with precision 1 and scale 0.
                    int nVal = 0;
                    bool bVal = (bool)oPropInfo.GetValue(p_oNtf);
                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    if (bVal)
                        nVal = 1;

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, nVal));
                    p_oCmd.Parameters[nParaCount].NumericScale = 0;
                    p_oCmd.Parameters[nParaCount].Precision = 1;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else if (oPropInfo.PropertyType == typeof(System.Int64))
                {
                    // Longs are always written as numeric with precision 16 and scale 0.
                    long lVal = (long)oPropInfo.GetValue(p_oNtf);

                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, lVal));
                    p_oCmd.Parameters[nParaCount].NumericScale = 0;
                    p_oCmd.Parameters[nParaCount].Precision = 16;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else if (oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime dtVal = (DateTime)oPropInfo.GetValue(p_oNtf);

                    // An unset DateTime (DateTime.MinValue) counts as absent and the column is
                    // omitted; any other value is sent as adDBTimeStamp.
                    if (dtVal == default(DateTime))
                    {
                        continue;
                    }

                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 10, dtVal));
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else
                {
                    // Every property type not matched above is unboxed as int, so a value that
                    // does not unbox to int throws InvalidCastException and aborts the build. The
                    // value is sent as numeric with precision 16 and scale 0.
                    int nKey = (int)oPropInfo.GetValue(p_oNtf);
                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, nKey));
                    p_oCmd.Parameters[nParaCount].NumericScale = 0;
                    p_oCmd.Parameters[nParaCount].Precision = 16;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }

            }

            // The fixed columns go last with no leading comma, relying on every loop branch having
            // left a trailing comma after its column.
            strStmtCols.Append("VPNAME,LOCALACCOUNTID");
            // VPNAME takes the Product value, or DBNull when Product is null, empty or whitespace.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, (string.IsNullOrWhiteSpace(Product)) ? (object)DBNull.Value : Product));
            // NtfLocalAccountId is excluded from the reflected columns and written here as
            // LOCALACCOUNTID with a declared size of 34.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("LOCALACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, p_oNtf.NtfLocalAccountId));

            strStmtColVals.Append("?,?");
            
            if (strStmtColVals.Length > 0)
            {
                strCmd.Append("INSERT INTO DTSACCTNTF_NOTIFICATION (");

                strCmd.Append(strStmtCols.ToString());
                // When DsnFiType is 1 the generated IDNTF comes back as a result row through an
                // OUTPUT clause placed between the column list and VALUES.
                strCmd.Append(") "+ (DsnFiType == 1 ? "OUTPUT INSERTED.IDNTF" : "")+ " VALUES (");

                strCmd.Append(strStmtColVals.ToString());
                // Otherwise a trailing RETURNING IDNTF INTO ? clause is used; this method appends
                // no parameter for that extra placeholder.
                strCmd.Append(") "+ (DsnFiType == 1 ? "" : "returning IDNTF into ?")+"\r\n");
            }

            return strCmd.ToString();
        }

        /// <summary>
        /// Same reflection walk as m_GetSqlForNtf but over a Statement, using
        /// m_FormatSqlStmtColName for column names, targeting DTSACCTSTMT_STATEMENT and returning
        /// IDSTMT. It also stores p_strStmtFormatOri in STMTFORMATORI. The type mapping, the
        /// skipping of empty strings and unset dates, and the positional order of columns,
        /// placeholders and parameters follow the same rules.
        /// </summary>
        private string m_GetSqlForStmt(Statement p_oStmt, ref Command p_oCmd, string p_strStmtFormatOri) //XMLREPORT
        {
            StringBuilder strCmd = new StringBuilder(256);
            StringBuilder strStmtCols = new StringBuilder(256);
            StringBuilder strStmtColVals = new StringBuilder(256);

            int nParaCount = 0;
            foreach (PropertyInfo oPropInfo in p_oStmt.GetType().GetProperties())
            {
                if (0 == String.Compare(oPropInfo.Name, "StatementAccountOwner")
                       || 0 == String.Compare(oPropInfo.Name, "StatementBICAccount")
                       || 0 == String.Compare(oPropInfo.Name, "StatementNbrEntry")
                       || 0 == String.Compare(oPropInfo.Name, "Format")
                       || 0 == String.Compare(oPropInfo.Name, "StatementLocalAccountId"))
                {   // These column may be available to DTSACCTSTMT_STATEMENT table.
                    // DTSACCTNTF_NOTIFICATION table doesn't have these columns.
                    continue;
                }

                string columnName = m_FormatSqlStmtColName(oPropInfo.Name);
                if (oPropInfo.PropertyType == typeof(System.String))      // for some reason, the xsd.exe thing thinks we want these to be strings
                {
                    String oVal = (String)oPropInfo.GetValue(p_oStmt);

                    if (String.IsNullOrEmpty(oVal))
                    {
                        continue;
                    }
                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, oVal.Length, oVal));
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                // only optional fields can be null
                else if (oPropInfo.PropertyType == typeof(System.Decimal))
                {
                    Decimal oVal = (Decimal)oPropInfo.GetValue(p_oStmt);

                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, oVal));
                    p_oCmd.Parameters[nParaCount].NumericScale = 5;
                    p_oCmd.Parameters[nParaCount].Precision = 19;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else if (oPropInfo.PropertyType == typeof(System.Boolean))
                {
                    int nVal = 0;
                    bool bVal = (bool)oPropInfo.GetValue(p_oStmt);
                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    if (bVal)
                        nVal = 1;

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, nVal));
                    p_oCmd.Parameters[nParaCount].NumericScale = 0;
                    p_oCmd.Parameters[nParaCount].Precision = 1;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else if (oPropInfo.PropertyType == typeof(System.Int64))
                {
                    long lVal = (long)oPropInfo.GetValue(p_oStmt);

                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, lVal));
                    p_oCmd.Parameters[nParaCount].NumericScale = 0;
                    p_oCmd.Parameters[nParaCount].Precision = 16;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else if (oPropInfo.PropertyType == typeof(System.DateTime))
                {
                    DateTime dtVal = (DateTime)oPropInfo.GetValue(p_oStmt);

                    if (dtVal == default(DateTime))
                    {
                        continue;
                    }

                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 10, dtVal));
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
                else
                {
                    int nKey = (int)oPropInfo.GetValue(p_oStmt);
                    strStmtCols.Append(columnName);
                    strStmtCols.Append(",");

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(columnName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, nKey));
                    p_oCmd.Parameters[nParaCount].NumericScale = 0;
                    p_oCmd.Parameters[nParaCount].Precision = 16;
                    nParaCount++;

                    strStmtColVals.Append("?,");
                }
            }

            strStmtCols.Append("VPNAME,LOCALACCOUNTID,STMTFORMATORI");

            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, (string.IsNullOrWhiteSpace(Product)) ? (object)DBNull.Value : Product));
            // StatementLocalAccountId is skipped by the loop and bound here as LOCALACCOUNTID.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("LOCALACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, p_oStmt.StatementLocalAccountId));
            // The original statement format is stored as given, with a declared size of 50.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STMTFORMATORI", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_strStmtFormatOri));

            strStmtColVals.Append("?,?,?");

            if (strStmtColVals.Length > 0)
            {
                strCmd.Append("INSERT INTO DTSACCTSTMT_STATEMENT (");

                strCmd.Append(strStmtCols.ToString());
                // Same id return choice as the notification insert: OUTPUT INSERTED.IDSTMT when
                // DsnFiType is 1, otherwise RETURNING IDSTMT INTO ? with no parameter appended
                // here for it.
                strCmd.Append(") "+ (DsnFiType == 1 ? "OUTPUT INSERTED.IDSTMT" : "")+ " VALUES (");

                strCmd.Append(strStmtColVals.ToString());
                strCmd.Append(") "+ (DsnFiType == 1 ? "" : "returning IDSTMT into ?")+"\r\n");
            }

            return strCmd.ToString();
        }

        /// <summary>
        /// Writes one JSON object describing a statement import outcome to the report stream. The
        /// status is created when p_strErrMess is null, and rejected with the encoded error
        /// otherwise. Field values other than the error are appended as they are, and nothing is
        /// written before or after the braces.
        /// </summary>
        private void m_GenRpt(StreamWriter p_streamReport, Statement p_oStmt, string p_strErrMess = null)
        {
            StringBuilder strJson = new StringBuilder(256);

            strJson.Append("{");

            strJson.Append("\"ibanaccountid\":\"");
            strJson.Append(p_oStmt.IBANAccountId);
            strJson.Append("\", ");

            strJson.Append("\"statementid\":\"");
            strJson.Append(p_oStmt.StatementId);
            strJson.Append("\",");

            strJson.Append("\"bicbank\":\"");
            strJson.Append(p_oStmt.StatementBICAccount);
            strJson.Append("\",");

            strJson.Append("\"cptecompany\":\"");
            strJson.Append(p_oStmt.StatementAccountOwner);
            strJson.Append("\",");

            strJson.Append("\"cptecurrency\":\"");
            strJson.Append(p_oStmt.AccountCurrency);
            strJson.Append("\",");

            strJson.Append("\"nbrentry\":\"");
            strJson.Append(p_oStmt.StatementNbrEntry);
            strJson.Append("\",");

            // closingbalancedatetime is omitted when unset; dates use the invariant culture and a
            // yyyy-MM-dd HH:mm:ss layout, so the output does not vary with the machine's locale.
            if (p_oStmt.ClosingBalanceDateTime != default(DateTime))
            {
                strJson.Append("\"closingbalancedatetime\":\"");
                strJson.Append(p_oStmt.ClosingBalanceDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo));
                strJson.Append("\",");
            }

            // creadate is always written, so an unset creation time appears as the minimum
            // DateTime.
            strJson.Append("\"creadate\":\"");
            strJson.Append(p_oStmt.CreationDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo));
            strJson.Append("\",");

            if (p_strErrMess == null)
                strJson.Append("\"status\":\"created\"");
            else
            {
                // The verbatim string puts a line break and indentation between the status and
                // error members, which is only whitespace inside the JSON object;
                // JavaScriptStringEncode escapes quotes, backslashes and control characters in the
                // message.
                strJson.AppendFormat(@"""status"":""rejected"",
                                      ""error"":""{0}""", System.Web.HttpUtility.JavaScriptStringEncode(p_strErrMess));
            }

            strJson.Append("}");

            p_streamReport.Write(strJson.ToString());
        }

        // Update worktype's bit at index th
        //  To store multiple flag for one variable
        private void m_UpdateWorkType(ref int workType, int index, bool Value)
        {
            // Splits the low 8 bits of workType into bits[0] (least significant) to bits[7], sets
            // the bit at index, then rebuilds from bits[7] down so bits[0] lands back in the
            // lowest position. For example workType 5 (binary 101) with index 1 and true gives 7
            // (binary 111); with index 0 and false it gives 4. Bits above the lowest 8 are
            // dropped, and an index outside 0 to 7 makes BitArray throw
            // ArgumentOutOfRangeException.
            BitArray bits = new BitArray(8);
            for (int cnt = 0; cnt < 8; cnt++)
            {
                bits[cnt] = (workType % 2 == 0) ? false : true;
                workType = workType / 2;
            }
            bits[index] = Value;
            workType = 0;
            for (int cnt = 0; cnt < 8; cnt++)
            {
                workType = 2 * workType;
                workType = workType + (bits[7 - cnt] ? 1 : 0);
            }
        }

        /// <summary>
        /// Resolves the bank BIC and the account owner key for a local account by running the SQL
        /// templates in m_strBicBank and m_strAcctOwner on the caller's command, reading only the
        /// first row of each. It throws if either comes back empty; the BIC is checked before the
        /// owner query runs.
        /// </summary>
        private void m_GetAcctownerAndBicBank(ref string p_strAcctOwner, ref string p_strBkBic, string p_strLocalAcct, ref Command p_oCmd)
        {
            StringBuilder strCmd = new StringBuilder(256);
            Recordset rs = null;

            object rc;
            // Both outputs are reset first, so after a throw they hold empty strings, or only the
            // BIC.
            p_strAcctOwner = "";
            p_strBkBic = "";

            // Single quotes are doubled before the account is spliced into the $CPTELOCAL$ token
            // of each template, and a null account becomes an empty string.
            string strSafeLocalAcct = (p_strLocalAcct ?? "").Replace("'", "''");

            strCmd.Append(m_strBicBank.Replace("$CPTELOCAL$", strSafeLocalAcct));
            // Overwrites whatever CommandText the caller's command held.
            p_oCmd.CommandText = strCmd.ToString();
            rs = p_oCmd.Execute(out rc);
            // Clearing the builder keeps the owner query from being appended after the BIC query
            // text.
            strCmd.Clear();
            if (!rs.EOF)
                p_strBkBic = (!DBNull.Value.Equals(rs["BIC"])) ? ((string)rs["BIC"]).Trim() : "";

            rs.Close();
            rs = null;

            // No row, a NULL BIC and a blank BIC all end here, since Trim turns a whitespace-only
            // value into an empty string.
            if (string.IsNullOrEmpty(p_strBkBic))
                throw new Exception(string.Format("Bic bank was empty or you do not have rights access to the account [{0}] ", p_strLocalAcct));

            strCmd.Append(m_strAcctOwner.Replace("$CPTELOCAL$", strSafeLocalAcct));
            p_oCmd.CommandText = strCmd.ToString();
            rs = p_oCmd.Execute(out rc);
            strCmd.Clear();

            // The owner is read from the KEY column of the first row, trimmed the same way.
            if (!rs.EOF)
                p_strAcctOwner = (!DBNull.Value.Equals(rs["KEY"]))? ((string)rs["KEY"]).Trim() : "";

            rs.Close();
            rs = null;

            if (string.IsNullOrEmpty(p_strAcctOwner))
                throw new Exception(string.Format("Account owner was empty for [{0}] ", p_strLocalAcct));
        }

        /// <summary>
        /// Looks up BIC and owner in XC_TRANSCO, keyed by account and currency joined with a pipe,
        /// e.g. INPUT 'ACC1|EUR'. Unlike m_GetAcctownerAndBicBank it does not throw for a missing,
        /// NULL or empty entry; both outputs simply stay empty.
        /// </summary>
        private void m_GetBicAndAcctOwnerFromTranco(ref string p_strAcctOwner, ref string p_strBkBic, string p_strLocalAcct, string p_strAcctCurr, ref Command p_oCmd)
        {
            Recordset rs = null;
            object rc;
            p_strAcctOwner = "";
            p_strBkBic = "";

            // The transcoding table's id is found by its name in XC_TABLES, and single quotes in
            // both key parts are doubled before concatenation.
            p_oCmd.CommandText = "SELECT OUTPUT from XC_TRANSCO WHERE ID_TABLE = (SELECT ID_TABLE FROM XC_TABLES WHERE NOM = 'RIB_BIC_OWNER_AVBAL') AND INPUT = '" + (p_strLocalAcct ?? "").Replace("'", "''") + "|" + (p_strAcctCurr ?? "").Replace("'", "''") + "'";
            rs = p_oCmd.Execute(out rc);

            if (!rs.EOF)
            {
                String strValue = (!DBNull.Value.Equals(rs["OUTPUT"])) ? ((string)rs["OUTPUT"]).Trim() : "";

                if (!string.IsNullOrEmpty(strValue))
                {
                    // The stored value is read as BIC then owner separated by a pipe, e.g.
                    // 'BIC1|OWNER1' gives BIC1 and OWNER1; further parts are ignored and each part
                    // is not trimmed on its own.
                    string[] arrayValue = strValue.Split('|');
                    p_strBkBic = arrayValue[0];
                    p_strAcctOwner = arrayValue[1];
                }
            }

            rs.Close();
            rs = null;
        }
    }
}

/*
 * Builds the SQL that inserts an account report and fills in an internal transaction code for each
 * statement entry, running everything through the caller's ADODB command. m_GetSqlForRpt reflects
 * over a Report's properties and, for each property it keeps, appends a column name, a positional
 * ? placeholder and a typed parameter to the command, so the three stay in the same order.
 * m_GetBtcInternalCode reads a statement's entries and takes a slice of the IBAN whose position
 * comes from a RIB_DESC lookup. It then picks the best-matching BTC_DESCRIPTION row in XC_TRANSCO
 * for each entry and writes that row's OUTPUT back to the entry. DsnFiType == 1 selects one SQL
 * form (OUTPUT INSERTED, LEN) and any other value the other (returning … into, LENGTH).
 */
using System;
using System.Linq;
using System.Reflection;
using System.Text;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Returns the INSERT text and appends its parameters to p_oCmd in the same order as the ?
        /// marks. Parameters[iNbrParams] addresses the parameter just appended, so p_oCmd must have
        /// no parameters on entry, or scale and precision land on the wrong one.
        /// </summary>
        private string m_GetSqlForRpt(Report p_oRpt, ref ADODB.Command p_oCmd)
        {
            StringBuilder sSql = new StringBuilder(256);
            StringBuilder sCols = new StringBuilder(256);
            StringBuilder sVals = new StringBuilder(256);
            Int32 iNbrParams;

            iNbrParams = 0;
            foreach (PropertyInfo p_oPropInfo in p_oRpt.GetType().GetProperties())
            {
                // These four properties never become columns from reflection; ReportLocalAccountId
                // is instead appended at the end as LOCALACCOUNTID.
                if (string.Compare(p_oPropInfo.Name, "ReportAccountOwner") == 0 || string.Compare(p_oPropInfo.Name, "ReportBICAccount") == 0 || string.Compare(p_oPropInfo.Name, "ReportNbrEntry") == 0 || string.Compare(p_oPropInfo.Name, "ReportLocalAccountId") == 0)
                    continue;

                string sCol = m_FormatSqlRptColName(p_oPropInfo.Name);

                if (p_oPropInfo.PropertyType == typeof(string))
                {
                    string lval = (string)p_oPropInfo.GetValue(p_oRpt);
                    // Null or empty strings add no column at all, so that column takes whatever
                    // the table gives an omitted column.
                    if (string.IsNullOrEmpty(lval))
                        continue;

                    sCols.Append(sCol);
                    sCols.Append(",");
                    // The parameter size is the value's own length; an empty string never gets
                    // here, so the size is at least 1.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(sCol, ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, lval.Length, lval));
                    iNbrParams++;
                    sVals.Append("?,");
                }
                else if (p_oPropInfo.PropertyType == typeof(decimal))
                {
                    decimal lval = (decimal)p_oPropInfo.GetValue(p_oRpt);
                    sCols.Append(sCol);
                    sCols.Append(",");
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(sCol, ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, lval));
                    // Decimals are sent as numeric(19,5), so fractional digits beyond five fall to
                    // the scale the provider applies.
                    p_oCmd.Parameters[iNbrParams].NumericScale = 5;
                    p_oCmd.Parameters[iNbrParams].Precision = 19;
                    iNbrParams++;
                    sVals.Append("?,");
                }
                else if (p_oPropInfo.PropertyType == typeof(bool))
                {
                    // Booleans are stored as a one-digit number: true gives 1, false gives 0.
                    Int32 lval = 0;
                    bool bVal = (bool)p_oPropInfo.GetValue(p_oRpt);
                    sCols.Append(sCol);
                    sCols.Append(",");
                    if (bVal)
                        lval = 1;
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(sCol, ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, lval));
                    p_oCmd.Parameters[iNbrParams].NumericScale = 0;
                    p_oCmd.Parameters[iNbrParams].Precision = 1;
                    iNbrParams++;
                    sVals.Append("?,");
                }
                else if (p_oPropInfo.PropertyType == typeof(long))
                {
                    long lval = (long)p_oPropInfo.GetValue(p_oRpt);
                    sCols.Append(sCol);
                    sCols.Append(",");
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(sCol, ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, lval));
                    p_oCmd.Parameters[iNbrParams].NumericScale = 0;
                    p_oCmd.Parameters[iNbrParams].Precision = 16;
                    iNbrParams++;
                    sVals.Append("?,");
                }
                else if (p_oPropInfo.PropertyType == typeof(DateTime))
                {
                    DateTime lval = (DateTime)p_oPropInfo.GetValue(p_oRpt);
                    // An unset DateTime (default value) is treated like an empty string and its
                    // column is left out.
                    if (lval == default(DateTime))
                        continue;
                    sCols.Append(sCol);
                    sCols.Append(",");
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(sCol, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 10, lval));
                    iNbrParams++;
                    sVals.Append("?,");
                }
                else
                {
                    // Every property that reaches this branch must hold an Int32; unboxing any
                    // other type throws InvalidCastException.
                    Int32 lval = (Int32)p_oPropInfo.GetValue(p_oRpt);
                    sCols.Append(sCol);
                    sCols.Append(",");
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter(sCol, ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, lval));
                    p_oCmd.Parameters[iNbrParams].NumericScale = 0;
                    p_oCmd.Parameters[iNbrParams].Precision = 16;
                    iNbrParams++;
                    sVals.Append("?,");
                }
            }

            // No trailing comma is trimmed from sCols or sVals because these two fixed columns
            // always close the lists.
            sCols.Append("VPNAME,LOCALACCOUNTID");
            // A blank or whitespace-only Product is sent as NULL rather than as an empty string.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, (string.IsNullOrWhiteSpace(Product) ? (object)DBNull.Value : Product)));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("LOCALACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oRpt.ReportLocalAccountId));
            sVals.Append("?,?");

            if (sVals.Length > 0)
            {
                sSql.Append("INSERT INTO DTSACCTRPT_REPORT (");
                sSql.Append(sCols.ToString());
                // With DsnFiType 1 the new IDRPT comes back as a result row via OUTPUT INSERTED;
                // otherwise the trailing returning clause adds one more ? that this method does
                // not bind.
                sSql.Append(") " + (DsnFiType == 1 ? "OUTPUT INSERTED.IDRPT" : "") + " VALUES (");
                sSql.Append(sVals.ToString());
                sSql.Append(") " + (DsnFiType == 1 ? "" : "returning IDRPT into ?") + "\r\n");
            }

            return sSql.ToString();
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal; null passes
        /// through unchanged.
        /// </summary>
        private static string m_EscapeSql(string p_sValue)
        {
            return p_sValue == null ? null : p_sValue.Replace("'", "''");
        }

        /// <summary>
        /// For each entry of statement p_iIdStmt, chooses an internal transaction code and updates
        /// BTCINTERNE. The method does nothing when the statement has no Format. p_oCmd's
        /// CommandText is overwritten several times, so the caller must not rely on its earlier
        /// text.
        /// </summary>
        private void m_GetBtcInternalCode(Int32 p_iIdStmt, Statement p_oStmt, ref ADODB.Command p_oCmd)
        {
            ADODB.Recordset rs1 = null;
            object rs_NumRows = System.Type.Missing;

            if (!string.IsNullOrEmpty(p_oStmt.Format))
            {
                string sFiller;

                // On balaye les mouvements
                p_oCmd.CommandText = "SELECT IDENTRY,CREDITINDICATOR,BANKTRANSACTIONLOCALCODE,BANKTRANSACTIONCODE,BANKTRANSACTIONFAMILYCODE,BANKTRANSACTIONSUBFAMILYCODE FROM DTSACCTSTMT_ENTRY WHERE IDSTMT = " + p_iIdStmt.ToString();
                rs1 = p_oCmd.Execute(out rs_NumRows, Type.Missing, (Int32)ADODB.CommandTypeEnum.adCmdUnspecified);

                while (!rs1.EOF)
                {
                    // On récupère le bon code BTC Internal en fonction de la branche BBAN du compte bancaire considéré
                    string filBtcId = "*", filTransLCod = "000700000000";
                    // Null codes become "*" and are then left out of the REPLACE chain, so only
                    // real codes count toward a match.
                    Int32 stmId = (System.Int32)rs1["IDENTRY"];
                    string banStmtFormat = m_EscapeSql(p_oStmt.Format);
                    // A credit indicator of 1 maps to "C"; any other value maps to "D".
                    string drCreInd = ((System.Int32)rs1["CREDITINDICATOR"] == 1 ? "C" : "D");
                    string traLocCod = m_EscapeSql((System.DBNull.Value.Equals(rs1["BANKTRANSACTIONLOCALCODE"]) ? "*" : rs1["BANKTRANSACTIONLOCALCODE"]).Trim());
                    string traCod = m_EscapeSql((System.DBNull.Value.Equals(rs1["BANKTRANSACTIONCODE"]) ? "*" : rs1["BANKTRANSACTIONCODE"]).Trim());
                    string traFamCod = m_EscapeSql((System.DBNull.Value.Equals(rs1["BANKTRANSACTIONFAMILYCODE"]) ? "*" : rs1["BANKTRANSACTIONFAMILYCODE"]).Trim());
                    string traSubFamCod = m_EscapeSql((System.DBNull.Value.Equals(rs1["BANKTRANSACTIONSUBFAMILYCODE"]) ? "*" : rs1["BANKTRANSACTIONSUBFAMILYCODE"]).Trim());

                    ADODB.Recordset rs2 = null;
                    // The first two IBAN characters (the country code) select a RIB_DESC row whose
                    // OUTPUT reads "offset|length".
                    p_oCmd.CommandText = "SELECT OUTPUT FROM XC_TRANSCO WHERE ID_TABLE = (SELECT ID_TABLE FROM XC_TABLES WHERE NOM = 'RIB_DESC') AND INPUT = '" + m_EscapeSql(p_oStmt.IBANAccountId.Substring(0, 2)) + "'";
                    rs2 = p_oCmd.Execute(out rs_NumRows, Type.Missing, (Int32)ADODB.CommandTypeEnum.adCmdUnspecified);
                    if (!rs2.EOF)
                    {
                        string[] wTmp = ((System.String)rs2["OUTPUT"]).Split('|');
                        // The offset skips four characters, the country code and check digits; for
                        // example, OUTPUT "5|5" takes Substring(9, 5). A non-numeric part throws
                        // FormatException, and an IBAN that is too short throws
                        // ArgumentOutOfRangeException.
                        filBtcId = m_EscapeSql(p_oStmt.IBANAccountId.Substring(4 + Int32.Parse(wTmp[0]), Int32.Parse(wTmp[1])));
                    }
                    rs2.Close();
                    rs2 = null;
                    // sFiller nests one REPLACE per known token, starting from INPUT, so the SQL
                    // length of what remains shrinks as more of the entry's tokens appear in a
                    // row.
                    sFiller = "";
                    if (filBtcId != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + filBtcId + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + filBtcId + "', '')";
                    }
                    if (banStmtFormat != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + banStmtFormat + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + banStmtFormat + "', '')";
                    }
                    if (drCreInd != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + drCreInd + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + drCreInd + "', '')";
                    }
                    if (traLocCod != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + traLocCod + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + traLocCod + "', '')";
                    }
                    if (traCod != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + traCod + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + traCod + "', '')";
                    }
                    if (traFamCod != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + traFamCod + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + traFamCod + "', '')";
                    }
                    if (traSubFamCod != "*")
                    {
                        if (string.IsNullOrEmpty(sFiller))
                            sFiller = "REPLACE(INPUT, '" + traSubFamCod + "', '')";
                        else
                            sFiller = "REPLACE(" + sFiller + ", '" + traSubFamCod + "', '')";
                    }

                    ADODB.Recordset rs3 = null;
                    // The LIKE filters keep rows that share at least one token in the right field
                    // position or that contain a "*" wildcard field. The outer query groups by
                    // OUTPUT and sorts by the smallest leftover length, and only the first row is
                    // read, so the best-covered candidate wins. For example, INPUT "A|B|C" with
                    // tokens A and C leaves "||" (2), which beats a row that leaves 4. REPLACE
                    // strips substrings anywhere in INPUT, not just whole fields.
                    p_oCmd.CommandText = "SELECT MIN(TAB.CNT), TAB.OUTPUT FROM( SELECT " + (DsnFiType == 1 ? "LEN" : "LENGTH") + "(" + sFiller + ") AS CNT, OUTPUT FROM XC_TRANSCO WHERE ID_TABLE = (SELECT ID_TABLE FROM XC_TABLES WHERE NOM = 'BTC_DESCRIPTION') AND (INPUT like '" + filBtcId + "|%'  OR INPUT like '%|" + banStmtFormat + "|%'  OR INPUT like '%|" + drCreInd + "|%'  OR INPUT like '%|" + traLocCod + "|%'  OR INPUT like '%|" + traCod + "|%'  OR INPUT like '%|" + traFamCod + "|%'  OR INPUT like '%|" + traSubFamCod + "' OR INPUT like '%|*|%' OR INPUT like '*|%' OR INPUT like '%|*' ) ) TAB GROUP BY TAB.OUTPUT ORDER BY MIN(TAB.CNT) ASC";
                    rs3 = p_oCmd.Execute(out rs_NumRows, Type.Missing, (Int32)ADODB.CommandTypeEnum.adCmdUnspecified);
                    // With no candidate row, the entry keeps the starting value of filTransLCod.
                    if (!rs3.EOF)
                        filTransLCod = (System.String)rs3["OUTPUT"];
                    rs3.Close();
                    rs3 = null;

                    // On met à jour la table
                    p_oCmd.CommandText = "UPDATE DTSACCTSTMT_ENTRY SET BTCINTERNE = '" + m_EscapeSql(filTransLCod) + "' WHERE IDENTRY = " + stmId.ToString();
                    // The update returns no rows, so adExecuteNoRecords skips building a
                    // recordset.
                    p_oCmd.Execute(out rs_NumRows, Type.Missing, (Int32)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                    // rs1 stays open across the inner queries on the same command, and advancing
                    // it moves on to the next entry.
                    rs1.MoveNext();
                }
                rs1.Close();
                rs1 = null;
            }
        }
    }
}

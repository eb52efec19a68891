/*
 * Imports a JSON report file by sending it to one of four handlers chosen by the STMTTYPE
 * parameter. It also has two duplicate checks that look for an existing report or statement row
 * matching an account, a date, a currency and the current Product, and throw a coded exception
 * when one is found. Both checks borrow the caller's ADODB Command, add positional parameters in
 * the order of the ? placeholders, and clear the parameter collection after executing so the
 * Command can be reused.
 */
using System;
//
//
using ADODB;
using System.Collections;
//
using System.Xml.Serialization;
//
using Newtonsoft.Json.Linq;
using System.Linq;
//
using DTSCOMMONPAY;
using System.Runtime.Remoting.Messaging;
using System.Data.SqlClient;
using System.Security.Cryptography;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Throws IMPORT_ERROR_4 when DTSACCTRPT_REPORT already has a row for this IBAN, the exact
        /// creation timestamp, the currency and this.Product; otherwise closes the recordset and
        /// returns.
        /// </summary>
        private void m_ErrorRpt(ref Command p_oCmd, Report p_oRpt)
        {
            if (Debug)
                Console.WriteLine(String.Format("Mode error For (IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oRpt.IBANAccountId, p_oRpt.CreationDateTime, p_oRpt.AccountCurrency, this.Product));

            Recordset oRs = null;
            Object dbAffected = Type.Missing;
            Int32 iLogRow = 0;

            p_oCmd.CommandText = "SELECT IDRPT FROM DTSACCTRPT_REPORT WHERE IBANACCOUNTID = ? AND CREATIONDATETIME = ? AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            // ADODB binds ? placeholders by position, so these Append calls must stay in the same
            // order as the WHERE clause; the sizes 34, 3 and 128 cap the IBAN, currency and
            // product lengths.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, p_oRpt.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, p_oRpt.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, p_oRpt.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, this.Product));
            oRs = p_oCmd.Execute(out dbAffected, ref dbAffected, -1);
            // Deleting from the last index down keeps the remaining indexes valid while items are
            // removed. This runs before the EOF test, so the Command is emptied even when the
            // duplicate exception follows.
            for (int iIndex = p_oCmd.Parameters.Count - 1; iIndex >= 0; iIndex--) p_oCmd.Parameters.Delete(iIndex);

            if (!oRs.EOF)
            {
                // The found id is only used for the debug message; the cast expects IDRPT to come
                // back as a 32-bit integer.
                iLogRow = (Int32)oRs["IDRPT"];
                if (Debug)
                    Console.WriteLine(String.Format("Import Error 4 (The following IdRpt was found [{0}]", iLogRow));
                throw new Exception("IMPORT_ERROR_4");
            }
            oRs.Close();
            oRs = null;
        }

        /// <summary>
        /// Same duplicate check for statements, but it throws IMPORT_ERROR_1 and matches the
        /// opening balance by calendar day instead of by exact timestamp.
        /// </summary>
        private void m_ErrorRdc(ref Command p_oCmd, Statement p_oStmt)
        {
            if (Debug)
                Console.WriteLine(String.Format("Mode error For (IBANACCOUNTID, OPENINGBALANCEDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oStmt.IBANAccountId, p_oStmt.OpeningBalanceDateTime, p_oStmt.AccountCurrency, this.Product));

            Recordset oRs = null;
            Object dbAffected = Type.Missing;
            Int32 iLogRow = 0;

            // DsnFiType 1 selects the CAST AS DATE form and any other value selects TRUNC. Both
            // drop the time of day, so an opening balance at 09:00 matches an existing one at
            // 17:30 on the same date.
            if (DsnFiType == 1)
                p_oCmd.CommandText = "SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ? AND CAST(OPENINGBALANCEDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ? AND  TRUNC(OPENINGBALANCEDATETIME) = TRUNC(?) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34, p_oStmt.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("OPENINGBALANCEDATETIME", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, p_oStmt.OpeningBalanceDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3, p_oStmt.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, this.Product));
            oRs = p_oCmd.Execute(out dbAffected, ref dbAffected, -1);
            for (int iIndex = p_oCmd.Parameters.Count - 1; iIndex >= 0; iIndex--) p_oCmd.Parameters.Delete(iIndex);

            if (!oRs.EOF)
            {
                iLogRow = (Int32)oRs["IDSTMT"];
                if (Debug)
                    Console.WriteLine(String.Format("Import Error 1 (The following IdStmt was found [{0}]", iLogRow));
                throw new Exception("IMPORT_ERROR_1");
            }
            oRs.Close();
            oRs = null;
        }

        public void RunJsonToDatabase(Hashtable p_hashParams, String p_strReportFile)
        {
            // A missing STMTTYPE key returns null from the Hashtable, so ToString throws before
            // any branch. Only "1", "2", "3" and "5" are handled; "4" or any other value reaches
            // the final exception, which names the type.
            if (String.Compare(p_hashParams["STMTTYPE"].ToString(), "1") == 0)
            {
                m_RunJsonToDatabaseRdc(p_hashParams, p_strReportFile);
            }
            else if (String.Compare(p_hashParams["STMTTYPE"].ToString(), "2") == 0)
            {
                m_RunJsonToDatabaseIntraday(p_hashParams, p_strReportFile);
            }
            else if (String.Compare(p_hashParams["STMTTYPE"].ToString(), "3") == 0)
            {
                m_RunJsonToDatabaseNtf(p_hashParams, p_strReportFile);
            }
            else if (String.Compare(p_hashParams["STMTTYPE"].ToString(), "5") == 0)
            {
                m_RunJsonToDatabaseSts(p_hashParams, p_strReportFile);
            }
            else
                throw new Exception("RunJsonToDatabase error : Type [" + p_hashParams["STMTTYPE"].ToString() + "] not implemented");
        }
    }
}

/*
 * Checks that an incoming bank statement continues from the balance state already stored for its
 * account before the import goes on. The method first looks for a stored balance row for the
 * account and currency in DTSPAYCPTE and, only if none exists there, in DTSPAYCPTE_CURRENCY.
 * Whichever table matches decides which set of three checks runs, and when neither matches the
 * method returns without checking anything. Each check is a COUNT(*) query run through the shared
 * ADO command, whose parameters are appended in placeholder order and deleted again afterwards. A
 * failed check throws an Exception whose message names the check, after an optional console line
 * in debug mode.
 */
using System;
using Microsoft.CSharp;
using UMAPILib;
using ADODB;
using System.Linq;
using System.Text;
using System.Web;
using Newtonsoft.Json;
using DTSCOMMONPAY;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// The command is reused for every query, so it is expected to arrive with no parameters:
        /// the ? markers bind by position, and the scale and precision settings below address
        /// Parameters[0]. The method throws on the first failed check, so later checks never run
        /// after a failure.
        /// </summary>
        private void m_ctrlStmtContinuity(ref Command p_oCmd, Statement p_oStmt)
        {
            StringBuilder SQL = new StringBuilder(256);
            Recordset rs = null;
            object recs = Type.Missing;

            string COMPTE = p_oStmt.StatementLocalAccountId;
            // A null or blank currency is treated as EUR; otherwise the code is upper-cased, so
            // "usd" becomes "USD", before it is matched against DEVISE.
            string DEVISE = String.IsNullOrWhiteSpace(p_oStmt.AccountCurrency) ? "EUR" : p_oStmt.AccountCurrency.ToUpper();
            // lFirst records whether a stored balance row was found; lErr is set by a failed check
            // and never reset, which works because every failure throws at once.
            bool lFirst = false, lErr = false;

            // Only rows that already hold both a final balance date and a current balance count as
            // a previous state to continue from.
            SQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE WHERE COMPTE = ? AND DEVISE = ? AND DATE_SOLDE_FINAL IS NOT NULL AND SOLDE_COURANT IS NOT NULL");
            p_oCmd.CommandText = SQL.ToString();
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50,
                COMPTE));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3,
                DEVISE));
            // Parameters are removed by name right after Execute, so the command is empty again
            // for the next query, which appends its own parameters in its own placeholder order.
            rs = p_oCmd.Execute(out recs); SQL.Clear();
            p_oCmd.Parameters.Delete("COMPTE");
            p_oCmd.Parameters.Delete("DEVISE");

            if ((int)rs["CNT"] > 0)
                lFirst = true;
            // The recordset is closed before the command is executed again for the next query.
            rs.Close(); rs = null;

            if (lFirst)
            {
                // Continuity Check 1 - FINAL Balance Date > OPENING Balance Date
                SQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE WHERE DATE_SOLDE_FINAL <= ? AND COMPTE = ? ");
                // Counts stored rows for the account, in any currency, whose final balance date is
                // on or before the statement's opening date.
                p_oCmd.CommandText = SQL.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0,
                    p_oStmt.OpeningBalanceDateTime));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50,
                    COMPTE));
                rs = p_oCmd.Execute(out recs); SQL.Clear();
                p_oCmd.Parameters.Delete("COMPTE");
                p_oCmd.Parameters.Delete("DATE_SOLDE_FINAL");

                // A count of zero means every stored final date lies after the opening date, for
                // example a stored final date one day past the opening date, and check 1 fails.
                if ((int)rs["CNT"] == 0)
                    lErr = true;
                rs.Close(); rs = null;

                if (lFirst && lErr)
                {
                    // In debug mode the failure is also written to the console; the
                    // CONTINUITY_ERROR_n message is what a caller receives.
                    if (this.Debug)
                        Console.WriteLine("Continuity Error 1 (Final Balance Date > Opening Balance Date)");
                    if (lErr)
                        throw new Exception("CONTINUITY_ERROR_1");
                }

                // Continuity Check 2 - Booking Entries Date < Closing Balance Date
                SQL.Append("SELECT COUNT(*) AS CNT FROM DTSACCTSTMT_ENTRY WHERE BOOKINGDATETIME >= ? AND IDSTMT in (SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ?) ");
                // Looks at entries already stored under every statement with the same IBAN, not
                // the account number used above; any of them booked at or after the new
                // statement's closing date fails check 2.
                p_oCmd.CommandText = SQL.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BOOKINGDATETIME", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0,
                    p_oStmt.ClosingBalanceDateTime));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34,
                    p_oStmt.IBANAccountId));
                rs = p_oCmd.Execute(out recs); SQL.Clear();
                p_oCmd.Parameters.Delete("BOOKINGDATETIME");
                p_oCmd.Parameters.Delete("IBANACCOUNTID");

                // A count of one or more is a failure here, the reverse of checks 1 and 3.
                if ((int)rs["CNT"] > 0)
                    lErr = true;
                rs.Close(); rs = null;

                if (lErr)
                {
                    if (this.Debug)
                        Console.WriteLine("Continuity Error 2 (Booking Date >= Closing Balance Date)");
                    if (lErr)
                        throw new Exception("CONTINUITY_ERROR_2");
                }

                // Continuity Check 3 - CURRENT Balance equals to OPENING Balance Amount
                SQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE WHERE SOLDE_COURANT = ? AND COMPTE = ? ");
                p_oCmd.CommandText = SQL.ToString();
                // The stored current balance is signed, so the opening amount is negated unless
                // the credit indicator is set: an opening of 150.25 with the indicator false is
                // compared as -150.25.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SOLDE_COURANT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0,
                    p_oStmt.OpeningBalanceAmount * (p_oStmt.OpeningBalanceCreditIndicator ? 1 : -1)));
                // Parameters[0] is SOLDE_COURANT only because the collection was emptied after the
                // previous query; scale 5 with precision 19 leaves 14 digits before the decimal
                // point.
                p_oCmd.Parameters[0].NumericScale = 5;
                p_oCmd.Parameters[0].Precision = 19;
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50,
                    COMPTE));
                rs = p_oCmd.Execute(out recs); SQL.Clear();
                p_oCmd.Parameters.Delete("COMPTE");
                p_oCmd.Parameters.Delete("SOLDE_COURANT");

                // Check 3 fails when no row for the account, in any currency, holds exactly the
                // signed opening amount.
                if ((int)rs["CNT"] == 0)
                    lErr = true;
                rs.Close(); rs = null;

                if (lErr)
                {
                    if (this.Debug)
                        Console.WriteLine("Continuity Error 3 (Current Balance <> Opening Balance Amount)");
                    if (lErr)
                        throw new Exception("CONTINUITY_ERROR_3");
                }
            }
            else
            {
                // First Check in the currency table
                SQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE COMPTE = ? AND DEVISE = ? AND DATE_SOLDE_FINAL IS NOT NULL AND SOLDE_COURANT IS NOT NULL");
                // Reached only when DTSPAYCPTE had no qualifying row; the same conditions are
                // tried against the per-currency table.
                p_oCmd.CommandText = SQL.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50,
                    COMPTE));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3,
                    DEVISE));
                rs = p_oCmd.Execute(out recs); SQL.Clear();
                p_oCmd.Parameters.Delete("COMPTE");
                p_oCmd.Parameters.Delete("DEVISE");

                // If this count is also zero, the account has no stored balance state in either
                // table and the method ends without any continuity check.
                if ((int)rs["CNT"] > 0)
                    lFirst = true;
                rs.Close(); rs = null;

                // Continuity
                if (lFirst)
                {
                    // Continuity Check 4 - FINAL Balance Date equals OPENING Balance Date
                    SQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE DATE_SOLDE_FINAL = ? AND COMPTE = ? AND DEVISE = ?");
                    // Unlike check 1, this requires the stored final date to equal the opening
                    // date exactly and also filters on currency, so three parameters are bound in
                    // the order of the three markers.
                    p_oCmd.CommandText = SQL.ToString();
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DATE_SOLDE_FINAL", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0,
                        p_oStmt.OpeningBalanceDateTime));
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50,
                        COMPTE));
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3,
                        DEVISE));
                    rs = p_oCmd.Execute(out recs); SQL.Clear();
                    p_oCmd.Parameters.Delete("COMPTE");
                    p_oCmd.Parameters.Delete("DATE_SOLDE_FINAL");
                    p_oCmd.Parameters.Delete("DEVISE");

                    // Check 4 fails when no stored row for this account and currency has a final
                    // date equal to the opening date.
                    if ((int)rs["CNT"] == 0)
                        lErr = true;
                    rs.Close(); rs = null;

                    if (lFirst && lErr)
                    {
                        if (this.Debug)
                            Console.WriteLine("Continuity Error 4 (Final Balance Date <> Opening Balance Date)");
                        if (lErr)
                            throw new Exception("CONTINUITY_ERROR_4");
                    }

                    // Continuity Check 5 - Booking Entries Date < Closing Balance Date
                    SQL.Append("SELECT COUNT(*) AS CNT FROM DTSACCTSTMT_ENTRY WHERE BOOKINGDATETIME >= ? AND IDSTMT in (SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ?) ");
                    // Same query as check 2: stored entries are matched by IBAN only, without any
                    // currency filter.
                    p_oCmd.CommandText = SQL.ToString();
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BOOKINGDATETIME", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0,
                        p_oStmt.ClosingBalanceDateTime));
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 34,
                        p_oStmt.IBANAccountId));
                    rs = p_oCmd.Execute(out recs); SQL.Clear();
                    p_oCmd.Parameters.Delete("BOOKINGDATETIME");
                    p_oCmd.Parameters.Delete("IBANACCOUNTID");

                    // Any entry booked at or after the closing date gives a count above zero and
                    // fails check 5.
                    if ((int)rs["CNT"] > 0)
                        lErr = true;
                    rs.Close(); rs = null;

                    if (lErr)
                    {
                        if (this.Debug)
                            Console.WriteLine("Continuity Error 5 (Booking Date >= Closing Balance Date)");
                        if (lErr)
                            throw new Exception("CONTINUITY_ERROR_5");
                    }

                    // Continuity Check 6 - CURRENT Balance equals to OPENING Balance Amount
                    SQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE SOLDE_COURANT = ? AND COMPTE = ? AND DEVISE = ?");
                    p_oCmd.CommandText = SQL.ToString();
                    // The amount is signed as for check 3, but this query also requires the stored
                    // row to be in the statement's currency.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SOLDE_COURANT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0,
                        p_oStmt.OpeningBalanceAmount * (p_oStmt.OpeningBalanceCreditIndicator ? 1 : -1)));
                    // SOLDE_COURANT is again the first appended parameter, since the previous
                    // query's parameters were all deleted.
                    p_oCmd.Parameters[0].NumericScale = 5;
                    p_oCmd.Parameters[0].Precision = 19;
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 50,
                        COMPTE));
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEVISE", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 3,
                        DEVISE));
                    rs = p_oCmd.Execute(out recs); SQL.Clear();
                    p_oCmd.Parameters.Delete("COMPTE");
                    p_oCmd.Parameters.Delete("SOLDE_COURANT");
                    p_oCmd.Parameters.Delete("DEVISE");

                    // Check 6 fails when no row for this account and currency holds exactly the
                    // signed opening amount.
                    if ((int)rs["CNT"] == 0)
                        lErr = true;
                    rs.Close(); rs = null;

                    if (lErr)
                    {
                        if (this.Debug)
                            Console.WriteLine("Continuity Error 6 (Current Balance <> Opening Balance Amount)");
                        if (lErr)
                            throw new Exception("CONTINUITY_ERROR_6");
                    }
                }
            }
        }
    }
}

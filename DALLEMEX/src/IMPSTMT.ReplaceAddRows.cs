/*
 * Looks up and removes previously imported notification, report and statement rows, and rejects
 * duplicate imports, before new data for the same account is written. Every routine takes the
 * caller's shared ADODB command by reference and follows the same steps: set CommandText, append
 * positional parameters in the order of the ? placeholders, execute, then empty the Parameters
 * collection so the next routine starts from index 0. Matches are keyed on IBAN account, currency
 * and the Product value stored in VPNAME. Most of them compare dates by calendar day: DsnFiType ==
 * 1 chooses the CAST ... AS DATE form and any other value the TRUNC form. Found ids go back
 * through ref arguments and are overwritten only when a row exists, while the error routines throw
 * Exception("IMPORT_ERROR_1") when a duplicate is present.
 */
using System;
using System.Linq;
using System.Xml.Schema;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        // *********************************************************************
        // Private routines for imports (Notification)

        private void m_ReplaceNtf(ref ADODB.Command p_oCmd, Notification p_oNtf, string p_strOirList, ref int p_iIdNtf)
        {
            // Finds the notification for this account, creation day, currency and Product, then
            // deletes only its entry rows whose BTCINTERNE is in p_strOirList; the notification
            // row itself stays. p_iIdNtf is both input and output: it is overwritten only when the
            // lookup finds a row, so a caller passing 0 gets 0 back when nothing matches and the
            // delete step is skipped.
            if (Debug) Console.WriteLine(string.Format("Mode Replace For (IBANACCOUNTID,CREATIONDATETIME,ACCOUNTCURRENCY,PRODUCT) ({0},{1},{2},{3})", p_oNtf.IBANAccountId, p_oNtf.CreationDateTime, p_oNtf.AccountCurrency, Product));
            ADODB.Recordset l_oRst = null;
            // Receives the ADO records-affected out argument; after the non-query Execute below it
            // holds the number of deleted rows.
            object l_iRecAfc = Type.Missing;
            // 1/ Lecture IdNtf
            if (DsnFiType == 1)
                p_oCmd.CommandText = "SELECT IDNTF FROM DTSACCTNTF_NOTIFICATION WHERE IBANACCOUNTID = ? AND CAST(CREATIONDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "SELECT IDNTF FROM DTSACCTNTF_NOTIFICATION WHERE IBANACCOUNTID = ? AND  TRUNC(CREATIONDATETIME) = TRUNC(?) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";

            // The four parameters bind to the ? marks by position, so they must be appended in the
            // order IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, VPNAME appear in the text;
            // the sizes 34, 3 and 128 cap the string lengths sent.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oNtf.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oNtf.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oNtf.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            // Returns a recordset positioned on the first matching row, or already at EOF when
            // nothing matches.
            l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
            // Walks from the last index down so each Delete removes the current tail without
            // shifting indices still to visit; the shared command must be empty before its next
            // use, since later routines append from index 0.
            for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                p_oCmd.Parameters.Delete(l_iCpt);
            // When several notifications match the same day, only the first row returned is used.
            if (!l_oRst.EOF)
                p_iIdNtf = (int)l_oRst["IDNTF"];
            l_oRst.Close();
            l_oRst = null;
            // 5.2/ Delete detail Entry
            if (p_iIdNtf != 0)
            {
                // p_strOirList is pasted into the IN clause as it stands, so it must be a
                // non-empty, comma-separated list already written as SQL values; the id is
                // appended as a number, e.g. list 7,9 and id 42 give "... BTCINTERNE in (7,9) AND
                // IDNTF = 42".
                p_oCmd.CommandText = ("DELETE FROM DTSACCTNTF_ENTRY WHERE BTCINTERNE in (" 
                    + (p_strOirList +  ") AND IDNTF = "
                    + p_iIdNtf.ToString()));
                // adExecuteNoRecords skips building a recordset; the count of deleted entries
                // still arrives in l_iRecAfc.
                p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                // Logs the warning whenever no entry rows were deleted, which includes the case
                // where the notification exists but none of its entries carry a listed BTCINTERNE
                // value.
                if (((int)l_iRecAfc == 0) && Debug)
                    Console.WriteLine(string.Format("Import warning 2 (No notification found for (IBANACCOUNTID,CREATIONDATETIME,ACCOUNTCURRENCY,PRODUCT) ({0},{1},{2},{3}). So you cannot replace it.", p_oNtf.IBANAccountId, p_oNtf.CreationDateTime, p_oNtf.AccountCurrency, Product));
                // No parameters were appended for the DELETE, so this loop normally finds an empty
                // collection; it keeps the command in the same empty state as every other path.
                for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                    p_oCmd.Parameters.Delete(l_iCpt);
            }
        }

        // *********************************************************************
        // Private routines for imports (Report)

        private void m_ReplaceRpt(ref ADODB.Command p_oCmd, Report p_oRpt)
        {
            // Deletes whole report rows matching this account, creation day, currency and Product,
            // so that fresh ones can be written in their place; zero matches is not an error and
            // only produces a debug warning.
            if (Debug) Console.WriteLine(string.Format("Mode Replace For (IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oRpt.IBANAccountId, p_oRpt.CreationDateTime, p_oRpt.AccountCurrency, Product));
            object l_iRecAfc = Type.Missing;
            // 1/ Delete Report
            if (DsnFiType == 1)
                p_oCmd.CommandText = "DELETE FROM DTSACCTRPT_REPORT WHERE IBANACCOUNTID = ? AND CAST(CREATIONDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "DELETE FROM DTSACCTRPT_REPORT WHERE IBANACCOUNTID = ? AND TRUNC(CREATIONDATETIME) = TRUNC(?) AND  ACCOUNTCURRENCY = ? AND VPNAME = ?";

            // Appended in the same positional order as the placeholders, which is identical in
            // both dialects of the DELETE text.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oRpt.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oRpt.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oRpt.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            /* execute the command */
            p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            // The deleted-row count decides the warning; with Debug off, a miss is silent.
            if ((int)l_iRecAfc == 0)
                if (Debug) Console.WriteLine(string.Format("Import warning 3 (No report found for (IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3}). So you cannot replace it.", p_oRpt.IBANAccountId, p_oRpt.CreationDateTime, p_oRpt.AccountCurrency, Product));
            // Leaves the shared command with no parameters for the next routine.
            for (int l_iCptCol = p_oCmd.Parameters.Count - 1; l_iCptCol >= 0; l_iCptCol--)
                p_oCmd.Parameters.Delete(l_iCptCol);
        }

        // *********************************************************************
        // Private routines for imports (Statement)

        private void m_ReplaceRdc(ref ADODB.Command p_oCmd, Statement p_oStmt)
        {
            // Deletes statements matching account, currency and Product plus both signed balances
            // and both balance days, so only a statement with identical opening and closing
            // figures is removed. Balances are compared signed: the amount is multiplied by 1 when
            // its credit indicator is true and by -1 otherwise, e.g. an opening amount of 150.25
            // with the indicator false is matched as -150.25.
            if (Debug) Console.WriteLine(string.Format("Mode Replace For (IBANACCOUNTID,OPENINGBALANCEAMOUNT,OPENINGBALANCEDATETIME,CLOSINGBALANCEAMOUNT,CLOSINGBALANCEDATETIME,ACCOUNTCURRENCY,PRODUCT) ({0},{1},{2},{3},{4},{5},{6})", p_oStmt.IBANAccountId, (p_oStmt.OpeningBalanceAmount * ((p_oStmt.OpeningBalanceCreditIndicator) ? 1 : -1)), p_oStmt.OpeningBalanceDateTime, (p_oStmt.ClosingBalanceAmount * ((p_oStmt.ClosingBalanceCreditIndicator) ? 1 : -1)), p_oStmt.ClosingBalanceDateTime, p_oStmt.AccountCurrency, Product));
            object l_iRecAfc = Type.Missing;
            // 1/ Delete Statement
            if (DsnFiType == 1)
                p_oCmd.CommandText = "DELETE FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ? AND  OPENINGBALANCEAMOUNT = ? AND CAST(OPENINGBALANCEDATETIME AS DATE) = CAST(? AS DATE) AND  CLOSINGBALANCEAMOUNT = ? AND CAST(CLOSINGBALANCEDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "DELETE FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ? AND  OPENINGBALANCEAMOUNT = ? AND  TRUNC(OPENINGBALANCEDATETIME) = TRUNC(?) AND  CLOSINGBALANCEAMOUNT = ? AND  TRUNC(CLOSINGBALANCEDATETIME) = TRUNC(?) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";

            // Seven parameters follow in placeholder order; the numeric settings below address
            // them by index, so inserting or reordering an Append shifts which parameter gets the
            // scale and precision.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oStmt.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("OPENINGBALANCEAMOUNT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, (p_oStmt.OpeningBalanceAmount * ((p_oStmt.OpeningBalanceCreditIndicator) ? 1 : -1))));
            // Index 1 is the opening balance just appended; precision 19 with scale 5 allows 14
            // digits before the decimal point and 5 after.
            p_oCmd.Parameters[1].NumericScale = 5;
            p_oCmd.Parameters[1].Precision = 19;
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("OPENINGBALANCEDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oStmt.OpeningBalanceDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CLOSINGBALANCEAMOUNT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, (p_oStmt.ClosingBalanceAmount * ((p_oStmt.ClosingBalanceCreditIndicator) ? 1 : -1))));
            // Index 3 is the closing balance, given the same numeric shape as the opening one.
            p_oCmd.Parameters[3].NumericScale = 5;
            p_oCmd.Parameters[3].Precision = 19;
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CLOSINGBALANCEDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oStmt.ClosingBalanceDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oStmt.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            /* execute the command */
            p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            // Zero deleted rows only logs a warning, and only when Debug is set.
            if ((int)l_iRecAfc == 0)
                if (Debug) Console.WriteLine(string.Format("Import warning 2 (No statement found for (IBANACCOUNTID,OPENINGBALANCEAMOUNT,OPENINGBALANCEDATETIME,CLOSINGBALANCEAMOUNT,CLOSINGBALANCEDATETIME,ACCOUNTCURRENCY,PRODUCT) ({0},{1},{2},{3},{4},{5},{6}). So you cannot replace it.", p_oStmt.IBANAccountId, (p_oStmt.OpeningBalanceAmount * ((p_oStmt.OpeningBalanceCreditIndicator) ? 1 : -1)), p_oStmt.OpeningBalanceDateTime, (p_oStmt.ClosingBalanceAmount * ((p_oStmt.ClosingBalanceCreditIndicator) ? 1 : -1)), p_oStmt.ClosingBalanceDateTime, p_oStmt.AccountCurrency, Product));
            // Clears the parameters so the shared command is empty for the next routine.
            for (int l_iCptCol = p_oCmd.Parameters.Count - 1; l_iCptCol >= 0; l_iCptCol--)
                p_oCmd.Parameters.Delete(l_iCptCol);
        }

        // *********************************************************************
        // Private routines for imports (Report)

        private void m_AddRpt(ref ADODB.Command p_oCmd, Report p_oRpt, ref int p_iIdRpt)
        {
            // Looks up the id of a report already stored for this account, currency and Product.
            // Unlike the other lookups, the creation date-time must match exactly, not just by
            // day, and the same SQL text is used whatever DsnFiType is. p_iIdRpt is changed only
            // when a row is found, so the caller's value comes back untouched when no report
            // exists.
            if (Debug) Console.WriteLine(string.Format("Mode add For (IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oRpt.IBANAccountId, p_oRpt.CreationDateTime, p_oRpt.AccountCurrency, Product));
            ADODB.Recordset l_oRst = null;
            object l_iRecAfc = Type.Missing;

            // Read the id of an already existing report
            p_oCmd.CommandText = "SELECT IDRPT FROM DTSACCTRPT_REPORT WHERE IBANACCOUNTID = ? AND CREATIONDATETIME = ? AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oRpt.IBANAccountId));
            // The parameter name differs from the column, but binding to the ? marks is by
            // position, so this value is compared with CREATIONDATETIME.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("OPENINGBALANCEDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oRpt.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oRpt.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
            // Parameters are cleared before the recordset is read, which is possible because the
            // result is already held in l_oRst.
            for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                p_oCmd.Parameters.Delete(l_iCpt);
            // Takes the first matching row only.
            if (!l_oRst.EOF)
                p_iIdRpt = (int)l_oRst["IDRPT"];
            // Closes the recordset before returning, once the id has been copied out.
            l_oRst.Close();
            l_oRst = null;
        }

        // *********************************************************************
        // Private routines for imports (Notification)

        private void m_AddNtf(ref ADODB.Command p_oCmd, Notification p_oNtf, ref int p_iIdNtf)
        {
            // Performs the same day-based notification lookup as m_ReplaceNtf but without touching
            // any entries. It only reports, through p_iIdNtf, the id of an existing notification
            // for the account, creation day, currency and Product, and leaves the argument
            // unchanged when none exists.
            if (Debug) Console.WriteLine(string.Format("Mode add For (IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oNtf.IBANAccountId, p_oNtf.CreationDateTime, p_oNtf.AccountCurrency, Product));
            ADODB.Recordset l_oRst = null;
            object l_iRecAfc = Type.Missing;
            if (DsnFiType == 1)
                p_oCmd.CommandText = "SELECT IDNTF FROM DTSACCTNTF_NOTIFICATION WHERE IBANACCOUNTID = ? AND CAST(CREATIONDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "SELECT IDNTF FROM DTSACCTNTF_NOTIFICATION WHERE IBANACCOUNTID = ? AND  TRUNC(CREATIONDATETIME) = TRUNC(?) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";

            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oNtf.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oNtf.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oNtf.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            // Returns a recordset; EOF at once means no matching notification.
            l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
            for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                p_oCmd.Parameters.Delete(l_iCpt);
            if (!l_oRst.EOF)
                p_iIdNtf = (int)l_oRst["IDNTF"];
            l_oRst.Close();
            l_oRst = null;
        }

        // *********************************************************************
        // Private routines for imports (Statement)

        private void m_AddRdc(ref ADODB.Command p_oCmd, Statement p_oStmt, ref int p_iIdStmt)
        {
            // Looks up an existing statement by account, opening-balance day, currency and Product
            // only. Balances and closing date are not compared here, so it can find a statement
            // that m_ReplaceRdc would not delete. p_iIdStmt is written only on a hit.
            if (Debug) Console.WriteLine(string.Format("Mode add For (IBANACCOUNTID, OPENINGBALANCEDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oStmt.IBANAccountId, p_oStmt.OpeningBalanceDateTime, p_oStmt.AccountCurrency, Product));
            ADODB.Recordset l_oRst = null;
            object l_iRecAfc = Type.Missing;
            // Read statement id
            if (DsnFiType == 1)
                p_oCmd.CommandText = "SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ? AND CAST(OPENINGBALANCEDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT WHERE IBANACCOUNTID = ? AND  TRUNC(OPENINGBALANCEDATETIME) = TRUNC(?) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";

            // Placeholder order is IBAN, opening date, currency, Product; the appends must keep
            // it.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oStmt.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("OPENINGBALANCEDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oStmt.OpeningBalanceDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oStmt.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
            for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                p_oCmd.Parameters.Delete(l_iCpt);
            // First row only, when several statements share the same opening day.
            if (!l_oRst.EOF)
                p_iIdStmt = (int)l_oRst["IDSTMT"];
            l_oRst.Close();
            l_oRst = null;
        }

        // *********************************************************************
        // Private routines for imports (Message of Input)

        private void m_ErrorMsg(ref ADODB.Command p_oCmd, MessageSts p_oMsg)
        {
            // Refuses a message that was already imported. If a row exists with the same message
            // identification, creation day and Product, it throws Exception("IMPORT_ERROR_1");
            // otherwise it returns with no effect on the database or its arguments.
            if (Debug) Console.WriteLine(string.Format("Mode error For (MESSAGEIDENTIFICATION, CREATIONDATETIME, PRODUCT) ({0},{1},{2})", p_oMsg.MessageIdentification, p_oMsg.CreationDateTime, Product));
            ADODB.Recordset l_oRst = null;
            object l_iRecAfc = Type.Missing;
            // Holds the found id only for the debug line; it is not returned to the caller.
            int l_iIdMes = 0; 
            if (DsnFiType == 1)
                p_oCmd.CommandText = "SELECT IDMES FROM DTSACCTSTATUS_MESSAGE WHERE MESSAGEIDENTIFICATION = ? AND CAST(CREATIONDATETIME AS DATE) = CAST(? AS DATE) AND VPNAME = ?";
            else
                p_oCmd.CommandText = "SELECT IDMES FROM DTSACCTSTATUS_MESSAGE WHERE MESSAGEIDENTIFICATION = ? AND  TRUNC(CREATIONDATETIME) = TRUNC(?) AND VPNAME = ?";

            // Three parameters in placeholder order: identification of up to 35 characters,
            // creation date, Product.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("MESSAGEIDENTIFICATION", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 35, p_oMsg.MessageIdentification));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oMsg.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
            // The parameters are removed before the possible throw below, so the shared command is
            // left empty even when the import is rejected.
            for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                p_oCmd.Parameters.Delete(l_iCpt);
            if (!l_oRst.EOF)
            {
                l_iIdMes = (int)l_oRst["IDMES"];
                if (Debug) Console.WriteLine(string.Format("Import Error 1 (The following IdMes was found [{0}]", l_iIdMes));
                // The exception carries only the fixed text IMPORT_ERROR_1, the same text
                // m_ErrorNtf throws, so both kinds of duplicate look alike to whoever catches it.
                throw new Exception("IMPORT_ERROR_1");
            }
            // Reached only when no earlier message was found.
            l_oRst.Close();
            l_oRst = null;
        }

        // *********************************************************************
        // Private routines for imports (Message of Notiffication)

        private void m_ErrorNtf(ref ADODB.Command p_oCmd, Notification p_oNtf, string p_strOirList, ref int p_iIdNtf)
        {
            // Rejects a notification whose entries were already imported. It finds the
            // notification for the account, creation day, currency and Product, counts its entries
            // whose BTCINTERNE is in p_strOirList, and throws Exception("IMPORT_ERROR_1") if that
            // count is above zero. A missing notification, or one whose entries carry none of the
            // listed values, passes; p_iIdNtf receives the id whenever the notification exists.
            if (Debug) Console.WriteLine(string.Format("Mode error For (IBANACCOUNTID, CREATIONDATETIME, ACCOUNTCURRENCY, PRODUCT) ({0},{1},{2},{3})", p_oNtf.IBANAccountId, p_oNtf.CreationDateTime, p_oNtf.AccountCurrency, Product));
            ADODB.Recordset l_oRst = null;
            object l_iRecAfc = Type.Missing;
            // Curr - Read IdNtf 
            if (DsnFiType == 1)
                p_oCmd.CommandText = "SELECT IDNTF FROM DTSACCTNTF_NOTIFICATION WHERE IBANACCOUNTID = ? AND CAST(CREATIONDATETIME AS DATE) = CAST(? AS DATE) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";
            else
                p_oCmd.CommandText = "SELECT IDNTF FROM DTSACCTNTF_NOTIFICATION WHERE IBANACCOUNTID = ? AND  TRUNC(CREATIONDATETIME) = TRUNC(?) AND ACCOUNTCURRENCY = ? AND VPNAME = ?";

            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IBANACCOUNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 34, p_oNtf.IBANAccountId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, p_oNtf.CreationDateTime));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNTCURRENCY", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oNtf.AccountCurrency));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
            l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
            for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                p_oCmd.Parameters.Delete(l_iCpt);
            // Only a hit overwrites the ref id; with a caller value of 0 and no hit, the entry
            // check below is skipped.
            if (!l_oRst.EOF)
                p_iIdNtf = (int)l_oRst["IDNTF"];
            l_oRst.Close();
            l_oRst = null;
            // Check if Ntf.btc exists
            if (p_iIdNtf != 0)
            {
                // Uses the same list splicing as the delete in m_ReplaceNtf, so p_strOirList must
                // be a non-empty comma-separated list in SQL form, e.g. id 42 and list 7,9 give
                // "... WHERE IDNTF = 42 AND BTCINTERNE in (7,9)".
                p_oCmd.CommandText = "SELECT COUNT(*) AS CNT FROM DTSACCTNTF_ENTRY WHERE IDNTF = "
                    + p_iIdNtf.ToString() + " AND BTCINTERNE in ("
                    + p_strOirList + ")";
                // COUNT(*) always yields exactly one row, so CNT is read below without an EOF
                // check.
                l_oRst = p_oCmd.Execute(out l_iRecAfc, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                for (int l_iCpt = p_oCmd.Parameters.Count - 1; l_iCpt >= 0; l_iCpt--)
                    p_oCmd.Parameters.Delete(l_iCpt);
                // Any non-zero count means at least one listed entry already belongs to this
                // notification.
                if ((int)l_oRst["CNT"] != 0)
                {
                    if (Debug) Console.WriteLine(string.Format("Import Error 1 (The following IdNtf,Btc was found [{0},{1}]", p_iIdNtf, p_strOirList));
                    // Same fixed exception text as in m_ErrorMsg.
                    throw new Exception("IMPORT_ERROR_1");
                }
                // Reached only when the count is zero, meaning none of the listed entries exist
                // yet.
                l_oRst.Close();
                l_oRst = null;
            }
        }
    }
}

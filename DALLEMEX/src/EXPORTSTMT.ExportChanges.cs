/*
 * Changes stored export definitions and reads or removes generated export jobs through ADODB. Each
 * method opens its own connection, runs its statements, and closes it. On failure it closes the
 * connection, rolling back first where it began a transaction, and rethrows. The update, delete,
 * activate and deactivate methods connect through the logged user's ActiveConnection, call
 * m_Check4eyes before writing, and append m_Add4eyesSQL to the statement's WHERE clause. The
 * generated-job methods connect through DsnFi and only touch DTSSTMTRPTJOB rows whose report has
 * one of the four listed RPTTYPE values.
 */
using System;
using System.Collections.Generic;
using ADODB;
using DTSCOMMONPAY;

namespace DALLEMEX
{
    public partial class EXPORTSTMT
    {
        /// <summary>
        /// Treats every null member of p_oNewExport or p_oNewExportData as "leave unchanged".
        /// Non-null header fields become SET clauses. Each non-null data group has its stored
        /// DTSREPORTDATA rows deleted, and m_InsertExportData then writes the new rows. The header
        /// update, the deletes and the inserts share one transaction, so they commit or roll back
        /// together.
        /// </summary>
        public void ExportUpdate(UMAPILib.UMAPIUser p_oLoggedUser, Export p_oOldExport, Export p_oNewExport, ExportData p_oNewExportData)
        {
            Connection oConn = new Connection();
            Command oCmd = new Command();
            // Type.Missing passed by ref as Execute's parameter array makes ADODB bind the values
            // from the command's Parameters collection instead.
            object oParams = System.Type.Missing;
            System.Object oRecordsAffected = oParams;

            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                // The transaction starts before the checks, and m_CheckOrigin receives this same
                // connection. An exception from any check therefore reaches the catch, which rolls
                // back before anything has been written.
                oConn.BeginTrans();
                m_CheckOrigin(oConn, p_oOldExport.origin);
                // Accounts are checked only when the caller supplies a new account list.
                if (p_oNewExportData.accounts != null)
                    m_CheckAccounts(p_oLoggedUser, p_oNewExportData.accounts);
                UMAPILib.PasswordPolicyWeb oPwdPolicy = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
                m_Check4eyes(p_oLoggedUser, p_oOldExport, oPwdPolicy);
                oCmd.ActiveConnection = oConn;
                // i counts the parameters appended so far, so right after each Append,
                // Parameters[i] addresses the parameter just added. That is how NumericScale and
                // Precision reach the correct one.
                int i = 0;

                // The ? placeholders are positional, so SET clauses must be added in the same
                // order as the Append calls below. For example, with only foruser and title set,
                // the text becomes "UPDATE DTSREPORT SET RPTUSERCODE=?,RPTRUNUSERCODE=?,RPTTITLE=?
                // WHERE RPTID=?" with four parameters in that order.
                oCmd.CommandText = $"UPDATE DTSREPORT SET RPTUSERCODE=?";
                if (p_oNewExport.foruser != null)
                    oCmd.CommandText += $",RPTRUNUSERCODE=?";
                if (p_oNewExport.language != null)
                    oCmd.CommandText += $",RPTLCID=?";
                if (p_oNewExport.name != null)
                    oCmd.CommandText += $",RPTNAME=?";
                if (p_oNewExport.title != null)
                    oCmd.CommandText += $",RPTTITLE=?";
                if (p_oNewExport.format != null)
                    oCmd.CommandText += $",RPTFORMAT=?";
                // The WHERE clause is closed here so that the four-eyes text appended later
                // extends it.
                oCmd.CommandText += " WHERE RPTID=?";

                // RPTUSERCODE is always written with the logged user's code, even when no other
                // field changes.
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                i++;
                if (p_oNewExport.foruser != null)
                {
                    oCmd.Parameters.Append(oCmd.CreateParameter("RPTRUNUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oNewExport.foruser));
                    i++;
                }
                if (p_oNewExport.language != null)
                {
                    // language arrives as a string. Int32.Parse throws on non-numeric text before
                    // anything executes, and the catch then rolls back.
                    oCmd.Parameters.Append(oCmd.CreateParameter("RPTLCID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, Int32.Parse(p_oNewExport.language)));
                    // If foruser was null, i is 1 at this point, which is the index of the RPTLCID
                    // parameter just appended.
                    oCmd.Parameters[i].NumericScale = 0;
                    oCmd.Parameters[i].Precision = 5;
                    i++;
                }
                if (p_oNewExport.name != null)
                {
                    // The name is bound with size 16 and the title below with size 80.
                    oCmd.Parameters.Append(oCmd.CreateParameter("RPTNAME", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 16, p_oNewExport.name));
                    i++;
                }
                if (p_oNewExport.title != null)
                {
                    oCmd.Parameters.Append(oCmd.CreateParameter("RPTTITLE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 80, p_oNewExport.title));
                    i++;
                }
                if (p_oNewExport.format != null)
                {
                    oCmd.Parameters.Append(oCmd.CreateParameter("RPTFORMAT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, Int32.Parse(p_oNewExport.format)));
                    oCmd.Parameters[i].NumericScale = 0;
                    oCmd.Parameters[i].Precision = 5;
                    i++;
                }
                // RPTID is bound as a whole number of up to 16 digits.
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oOldExport.elmntid));
                oCmd.Parameters[i].NumericScale = 0;
                oCmd.Parameters[i].Precision = 16;
                i++;

                oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                // The affected-row count is not inspected. An UPDATE that matches no row, for
                // instance because the four-eyes condition excludes it, does not stop the method.
                oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                // The header parameters are cleared before the DELETE statements run, because
                // those statements carry no placeholders. Deleting from the last index down avoids
                // shifting the indexes still to be removed.
                for (int j = oCmd.Parameters.Count - 1; j >= 0; j--)
                    oCmd.Parameters.Delete(j);

                //update exportdata
                if (p_oNewExportData.imppertyp != null)
                {
                    // Each DELETE removes the whole family of names tied to one setting. This way,
                    // dependent rows such as fixed date bounds do not survive when the setting is
                    // replaced. RPTID is a number and is written into the text directly.
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME IN (N'IMPPERTYP', N'CURIMPPERVAL', N'FIXIMPDATEFROM', N'FIXIMPDATETO', N'CUROPEDATEPERVAL', N'FIXOPEDATEDATEFROM', N'FIXOPEDATEDATETO')";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                // A non-null allaccounts clears both the ALLACCOUNTS flag and every individual
                // ACCOUNT row, so the new selection fully replaces the old one.
                if (p_oNewExportData.allaccounts != null)
                {
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME IN (N'ALLACCOUNTS', N'ACCOUNT')";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                if (p_oNewExportData.allbanks != null)
                {
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME IN (N'ALLBANKS', N'BANK')";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                if (p_oNewExportData.fields != null)
                {
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME = N'FIELD'";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                if (p_oNewExportData.execdatefrom != null)
                {
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME = N'EXECDATEFROM'";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                if (p_oNewExportData.execdateto != null)
                {
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME IN (N'EXECDATETO', N'EXECDATETODATE', N'EXECDATETONB')";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                if (p_oNewExportData.exectime != null)
                {
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME = N'EXECTIME'";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }
                if (p_oNewExportData.periodtype != null)
                {
                    // A new periodtype clears every day, week and month detail row, because the
                    // new type may use a different set of them.
                    oCmd.CommandText = $"DELETE FROM DTSREPORTDATA WHERE RPTID = {p_oOldExport.elmntid} AND RPTDATANAME IN (N'PERIODTYPE', N'PERIODDAY', N'PERIODDAYNB', N'PERIODWEEKNB', N'PERIODWEEKMONDAY', N'PERIODWEEKTUESDAY', N'PERIODWEEKWEDNESDAY', N'PERIODWEEKTHURSDAY', N'PERIODWEEKFRIDAY', N'PERIODWEEKSATURDAY', N'PERIODWEEKSUNDAY', N'PERIODMONTH', N'PERIODMONTHNUMDAY', N'PERIODMONTHNUMNB', N'PERIODMONTHRANKPOS', N'PERIODMONTHRANKDAY', N'PERIODMONTHRANKNB')";
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }

                // Runs on the same connection, so the inserts belong to the open transaction.
                m_InsertExportData(p_oLoggedUser, oConn, p_oOldExport.elmntid, p_oNewExportData);
                oConn.CommitTrans();
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception e)
            {
                // Rollback is attempted only on an open connection. If Open itself failed, there
                // is nothing to undo.
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oConn.RollbackTrans();
                    oConn.Close();
                }
                // throw (e) rethrows the same exception object, restarting its stack trace at this
                // point.
                throw (e);
            }
        }
        /// <summary>
        /// Deletes the DTSREPORT row after the four-eyes check, with one statement and no explicit
        /// transaction. The four-eyes suffix limits which rows the DELETE can reach.
        /// </summary>
        public void ExportDelete(UMAPILib.UMAPIUser p_oLoggedUser, Export p_oExport)
        {
            Connection oConn = new Connection();
            Command oCmd = new Command();
            object oParams = System.Type.Missing;
            System.Object oRecordsAffected = oParams;

            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                UMAPILib.PasswordPolicyWeb oPwdPolicy = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
                m_Check4eyes(p_oLoggedUser, p_oExport, oPwdPolicy);
                oCmd.ActiveConnection = oConn;

                oCmd.CommandText = $"DELETE FROM DTSREPORT WHERE RPTID = {p_oExport.elmntid}";
                // Appending here places the four-eyes text after the RPTID condition in the WHERE
                // clause.
                oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception e)
            {
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                    oConn.Close();
                throw (e);
            }
        }
        /// <summary>
        /// Sets the export's status to the active constant and records the acting user. The policy
        /// flag is tested before any connection opens, so a refused activation never touches the
        /// database.
        /// </summary>
        public void ExportActivate(UMAPILib.UMAPIUser p_oLoggedUser, Export p_oExport)
        {
            Connection oConn = new Connection();
            Command oCmd = new Command();
            object oParams = System.Type.Missing;
            System.Object oRecordsAffected = oParams;

            try
            {
                UMAPILib.PasswordPolicyWeb oPwdPolicy = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
                if (!oPwdPolicy.ActivateBankexport)
                    throw new Exception(_NO_ACTIVATION_MSG_);
                m_Check4eyes(p_oLoggedUser, p_oExport, oPwdPolicy);
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;

                // The status constant and the numeric id are written into the text, while the user
                // code is bound as the single ? parameter.
                oCmd.CommandText = $"UPDATE DTSREPORT SET RPTSTATUS = {_STATUS_ACTIF_}, RPTUSERCODE = ? WHERE RPTID = {p_oExport.elmntid}";
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception e)
            {
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                    oConn.Close();
                throw (e);
            }
        }
        /// <summary>
        /// Mirrors ExportActivate with the inactive status constant. The same ActivateBankexport
        /// flag gates both directions.
        /// </summary>
        public void ExportDeactivate(UMAPILib.UMAPIUser p_oLoggedUser, Export p_oExport)
        {
            Connection oConn = new Connection();
            Command oCmd = new Command();
            object oParams = System.Type.Missing;
            System.Object oRecordsAffected = oParams;

            try
            {
                UMAPILib.PasswordPolicyWeb oPwdPolicy = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
                if (!oPwdPolicy.ActivateBankexport)
                    throw new Exception(_NO_ACTIVATION_MSG_);
                m_Check4eyes(p_oLoggedUser, p_oExport, oPwdPolicy);
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;

                oCmd.CommandText = $"UPDATE DTSREPORT SET RPTSTATUS = {_STATUS_INACTIF_}, RPTUSERCODE = ? WHERE RPTID = {p_oExport.elmntid}";
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception e)
            {
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                    oConn.Close();
                throw (e);
            }
        }
        /// <summary>
        /// Returns the RESPONSE text of the job with the given IDJOB. It returns an empty string
        /// when no matching row exists or when RESPONSE is NULL.
        /// </summary>
        public string ExpGeneratedGetFile(string p_strExpJob)
        {
            // Connection to db
            Connection oConnDecaissement = new Connection();
            Command oCmd = new Command();
            Recordset oRec = null;
            object oRecordsAffected = System.Type.Missing;
            object oParams = System.Type.Missing;
            string export = "";

            try
            {
                oConnDecaissement.Open(DsnFi, "", "", -1);
                oCmd.ActiveConnection = oConnDecaissement;

                oCmd.CommandText = "SELECT RESPONSE FROM DTSSTMTRPTJOB WHERE IDJOB = ? AND RPTID in (SELECT DTSREPORT.RPTID FROM DTSREPORT WHERE DTSREPORT.RPTTYPE in (101,102,103,104)) ";
                // The job id is bound as fixed-length adChar of size 50.
                oCmd.Parameters.Append(oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strExpJob));
                // The options argument -1 leaves the command type for the provider to determine,
                // and the call returns an open recordset.
                oRec = oCmd.Execute(out oRecordsAffected, ref oParams, -1);
                for (int i = oCmd.Parameters.Count - 1; i >= 0; i--)
                    oCmd.Parameters.Delete(i);

                // Only the first matching row is read; any further rows are ignored.
                if (oRec.EOF == false)
                {
                    export = DBNull.Value.Equals(oRec["RESPONSE"]) ? "" : (string)oRec["RESPONSE"];
                }

                oRec.Close();
                oRec = null;

                oCmd = null;

                oConnDecaissement.Close();
                oConnDecaissement = null;

                return (export);
            }
            catch (Exception e)
            {
                // The Debug flag only controls console logging; the error is rethrown either way.
                if (Debug)
                    System.Console.WriteLine("ExpGeneratedGetFile error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                // The recordset is closed first, since it depends on the connection closed next.
                if (oRec != null && oRec.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oRec.Close();
                    oRec = null;
                }
                if (oConnDecaissement != null && oConnDecaissement.State == (int)ObjectStateEnum.adStateOpen)
                    oConnDecaissement.Close();

                // Only the message is carried over, so callers receive a plain Exception without
                // the original type or stack trace.
                throw new Exception(e.Message);
            }
        }
        /// <summary>
        /// Deletes every listed job id inside one transaction, so either all rows go or none do. An
        /// empty list simply commits an empty transaction.
        /// </summary>
        public void ExpGeneratedDelete(List<string> p_listExpGen)
        {
            // Connection to db
            Connection oConnDecaissement = new Connection();
            Command oCmd = new Command();
            object oRecordsAffected = System.Type.Missing;
            int intTransLevel = 0;

            try
            {
                oConnDecaissement.Open(DsnFi, "", "", -1);
                oCmd.ActiveConnection = oConnDecaissement;

                // BeginTrans returns the nesting level, so a nonzero intTransLevel means a transaction is
                // open and may be rolled back.
                intTransLevel = oConnDecaissement.BeginTrans();
                // One parameterised DELETE runs per id, reusing the same command object.
                for (int i = 0; i < p_listExpGen.Count; i++)
                {
                    oCmd.CommandText = "DELETE FROM DTSSTMTRPTJOB WHERE IDJOB = ? AND RPTID in (SELECT DTSREPORT.RPTID FROM DTSREPORT WHERE DTSREPORT.RPTTYPE in (101,102,103,104)) ";
                    oCmd.Parameters.Append(oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_listExpGen[i]));
                    // A fresh Type.Missing is used on each pass because Execute receives it by
                    // ref.
                    object oParams = System.Type.Missing;
                    oCmd.Execute(out oRecordsAffected, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
                    // The parameter is cleared after each execution, so the next Append again
                    // leaves exactly one parameter for the single ?.
                    for (int j = oCmd.Parameters.Count - 1; j >= 0; j--)
                        oCmd.Parameters.Delete(j);
                }
                oConnDecaissement.CommitTrans();
                // Resetting to zero after the commit keeps the catch from rolling back a committed
                // transaction if Close fails afterwards.
                intTransLevel = 0;

                oCmd = null;
                oConnDecaissement.Close();
                oConnDecaissement = null;
            }
            catch (Exception e)
            {
                if (Debug)
                    System.Console.WriteLine("ExpGeneratedDelete error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                if (oConnDecaissement != null && oConnDecaissement.State == (int)ObjectStateEnum.adStateOpen)
                {
                    // Rollback runs only while a transaction is still open. A failure in Open or
                    // BeginTrans leaves intTransLevel at 0.
                    if (intTransLevel != 0)
                        oConnDecaissement.RollbackTrans();
                    oConnDecaissement.Close();
                }
                throw new Exception(e.Message);
            }
        }
    }
}

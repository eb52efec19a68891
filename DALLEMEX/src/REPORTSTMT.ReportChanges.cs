/*
 * Changes stored bank report definitions in DTSREPORT and DTSREPORTDATA, and reads or deletes
 * generated report rows in DTSSTMTRPTJOB. Each public method opens its own ADODB connection: the
 * report-definition methods use the logged user's ActiveConnection, and the generated-report
 * methods use DsnFi. Before writing, the definition methods call m_Check4eyes. Each of their main
 * statements then gets the text returned by m_Add4eyesSQL appended after its WHERE clause. The
 * shared RPTID parameter is built by m_AppendReportIdParameter. On failure the connection is
 * closed, with a rollback where a transaction was begun, and the exception is thrown again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using ADODB;
using UMAPILib;
using System.Reflection;
using DTSCOMMONPAY;

namespace DALLEMEX
{
    public partial class REPORTSTMT
    {
        //**************************************************************************
        //**************************************************************************
        //
        //  PUBLIC 
        //
        //**************************************************************************
        //**************************************************************************
        #region "BANK REPORT"
     
        #region "PUBLIC : BANK REPORT"
        
        //**************************************************************************
        // modifiy report
        //************************************************************************** 

        public void ReportUpdate(UMAPIUser p_oLoggedUser, Report p_oOldReport, Report p_oNewReport, ReportData p_oNewReportData)
        {
            // oParams stays Type.Missing and is passed by ref to every Execute, so ADODB binds the
            // command's own Parameters collection instead of an argument array.
            ADODB.Connection cn = new ADODB.Connection();
            object lngRecsAffected = new object();
            object oParams = Type.Missing;

            //check if origin is really releated to current id
            try
            {
                cn.Open(p_oLoggedUser.ActiveConnection);
                // The transaction spans the origin check, the DTSREPORT update, the DTSREPORTDATA
                // deletes and m_InsertReportData, so a failure in any step rolls back all of them.
                cn.BeginTrans();

                //check before updating
                m_CheckOrigin(cn, p_oOldReport.origin);

                // check if accounts on new data are related to BANKSTATEMENT contract
                if (p_oNewReportData.accounts != null)
                {
                    // Accounts are validated only when the new data carries an account list; a
                    // null list skips the check.
                    m_CheckAccounts(p_oLoggedUser, p_oNewReportData.accounts);
                }

                // check =if user must work on 4eyes mode for resource
                UMAPILib.PasswordPolicyWeb oPasswordPolicyWeb = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
                // The same PasswordPolicyWeb instance is reused later by m_Add4eyesSQL, so the
                // check and the added SQL are built from one policy object.
                m_Check4eyes(p_oLoggedUser, p_oOldReport, oPasswordPolicyWeb);

                //update general data
                ADODB.Command cmd = new ADODB.Command();
                cmd.ActiveConnection = cn;
                // RPTUSERCODE is always rewritten with the logged user's code. Each other column
                // is added only when its new value is non-null, so null means leave it unchanged.
                // For example, with only title set the text becomes "UPDATE DTSREPORT SET
                // RPTUSERCODE=?,RPTTITLE=? WHERE RPTID=?".
                cmd.CommandText = @"UPDATE DTSREPORT SET RPTUSERCODE=?";
                if (p_oNewReport.foruser != null)
                {
                    cmd.CommandText = cmd.CommandText + ",RPTRUNUSERCODE=?";
                }
                if (p_oNewReport.language != null)
                {
                    cmd.CommandText = cmd.CommandText + ",RPTLCID=?";
                }
                if (p_oNewReport.title != null)
                {
                    cmd.CommandText = cmd.CommandText + ",RPTTITLE=?";
                }
                if (p_oNewReport.format != null)
                {
                    cmd.CommandText = cmd.CommandText + ",RPTFORMAT=?";
                }

                cmd.CommandText = cmd.CommandText + @" WHERE RPTID=?";


                // ADODB binds ? placeholders by position, so parameters must be appended in the
                // same order the SET clauses were added. m_intCnt holds the index of the parameter
                // just appended, so that NumericScale and Precision are set on the right one. For
                // example, with foruser and language set, RPTLCID is at index 2.
                Int32 m_intCnt = 0;
                cmd.Parameters.Append(cmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                m_intCnt = m_intCnt + 1;
                if (p_oNewReport.foruser != null)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("RPTRUNUSERCODE", ADODB.DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oNewReport.foruser));
                    m_intCnt = m_intCnt + 1;
                }
                if (p_oNewReport.language != null)
                {
                    // int.Parse throws on non-numeric language text; the catch block then rolls
                    // back the transaction and rethrows.
                    cmd.Parameters.Append(cmd.CreateParameter("RPTLCID", ADODB.DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oNewReport.language)));
                    cmd.Parameters[m_intCnt].NumericScale = 0; cmd.Parameters[m_intCnt].Precision = 5;
                    m_intCnt = m_intCnt + 1;
                }
                if (p_oNewReport.title != null)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("RPTTITLE", ADODB.DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 80, p_oNewReport.title));
                    m_intCnt = m_intCnt + 1;
                }
                if (p_oNewReport.format != null)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("RPTFORMAT", ADODB.DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oNewReport.format)));
                    // Format is bound as a numeric with precision 1 and scale 0, while the
                    // language above uses precision 5.
                    cmd.Parameters[m_intCnt].NumericScale = 0; cmd.Parameters[m_intCnt].Precision = 1;
                    m_intCnt = m_intCnt + 1;
                }
               
                // The row is addressed by the old report's elmntid; this parameter goes last to
                // match the trailing WHERE RPTID=?.
                cmd.Parameters.Append(cmd.CreateParameter("RPTID", ADODB.DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oOldReport.elmntid));
                cmd.Parameters[m_intCnt].NumericScale = 0; cmd.Parameters[m_intCnt].Precision = 16;
                m_intCnt = m_intCnt + 1;

                // The 4-eyes text is appended after WHERE RPTID=?, so it extends that condition.
                // It is added after all parameters have been appended.
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPasswordPolicyWeb);

                // The affected-row count is not inspected, so an update that matches no row does
                // not raise an error here.
                cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                // Parameters are deleted from the highest index down so the remaining indexes stay
                // valid. Then a single RPTID parameter is appended, and each following DELETE
                // reuses it through its one ? placeholder.
                for (int i = cmd.Parameters.Count - 1; i >= 0; i--) cmd.Parameters.Delete(i);
                m_AppendReportIdParameter(cmd, p_oOldReport.elmntid);

                // update specific data
                // imppertyp+curimpperval+fiximpdatefrom+fiximpdateto
                if (p_oNewReportData.imppertyp != null)
                {
                    // Each group of DTSREPORTDATA rows is deleted as a whole, but only when the
                    // group's leading field is present in the new data. This way related rows from
                    // the old setting cannot survive next to new ones, and groups that were not
                    // sent keep their stored rows.
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'IMPPERTYP', N'CURIMPPERVAL', N'FIXIMPDATEFROM', N'FIXIMPDATETO')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                // allaccounts+account
                if (p_oNewReportData.allaccounts != null)
                {
                    // A non-null allaccounts clears both the ALLACCOUNTS flag and every stored
                    // ACCOUNT row for the report.
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'ALLACCOUNTS', N'ACCOUNT')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                // allbanks+bank
                if (p_oNewReportData.allbanks != null)
                {
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'ALLBANKS', N'BANK')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                // group + subgroup
                if (p_oNewReportData.group != null)
                {
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'GROUP', N'SUBGROUP')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                // Any non-null sort1 clears all three sort keys, including SORT2 and SORT3.
                if (p_oNewReportData.sort1 != null)
                {
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'SORT1', N'SORT2', N'SORT3')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                if (p_oNewReportData.execdatefrom != null)
                {
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME = N'EXECDATEFROM'";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                if (p_oNewReportData.execdateto != null)
                {
                    // The end-date setting covers three names, so all three are removed together
                    // when execdateto is supplied.
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'EXECDATETO', N'EXECDATETODATE', N'EXECDATETONB')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }
                if (p_oNewReportData.periodtype != null)
                {
                    // Any non-null periodtype removes every period-related name in this list,
                    // covering day, week, month and rank settings.
                    cmd.CommandText = "DELETE FROM DTSREPORTDATA WHERE RPTID = ? AND RPTDATANAME IN (N'PERIODTYPE', N'PERIODDAY', N'PERIODDAYNB', N'PERIODWEEKNB', N'PERIODWEEKMONDAY', N'PERIODWEEKTUESDAY', N'PERIODWEEKWEDNESDAY', N'PERIODWEEKTHURSDAY', N'PERIODWEEKFRIDAY', N'PERIODWEEKSATURDAY', N'PERIODWEEKSUNDAY', N'PERIODMONTH', N'PERIODMONTHNUMDAY', N'PERIODMONTHNUMNB', N'PERIODMONTHRANKPOS', N'PERIODMONTHRANKDAY', N'PERIODMONTHRANKNB')";
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);        
                }

                // m_InsertReportData gets the open connection and the old report id, so its writes
                // run inside the same transaction as the deletes above.
                m_InsertReportData(p_oLoggedUser, cn, p_oOldReport.elmntid, p_oNewReportData);

                // The commit happens only after every check, update, delete and insert has
                // returned without throwing.
                cn.CommitTrans();

                cmd = null;
                cn.Close();
                cn  = null;
            }
            catch (Exception exc)
            {
                // The connection is open only if Open succeeded, and BeginTrans follows it
                // directly, so an open connection here means the transaction is rolled back before
                // closing. A failure inside Open skips this block.
                if (cn != null && cn.State == (int)ObjectStateEnum.adStateOpen)
                {
 
                    cn.RollbackTrans();
                    cn.Close();
                }

                throw (exc);
            }
        }

        #endregion


        //**************************************************************************
        // append report id parameter
        //**************************************************************************

        private static void m_AppendReportIdParameter(ADODB.Command p_oCmd, object p_oReportId)
        {
            // The report id is bound as numeric with precision 16 and scale 0, the same settings
            // ReportUpdate uses inline. Delete, activate and deactivate use this helper.
            ADODB.Parameter prm = p_oCmd.CreateParameter("RPTID", ADODB.DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oReportId);
            prm.NumericScale = 0; prm.Precision = 16;
            p_oCmd.Parameters.Append(prm);
        }

        //**************************************************************************
        // delete report
        //**************************************************************************   
        public void ReportDelete(UMAPIUser p_oLoggedUser, Report p_oReport)
        {
            // Deletion runs a single statement without an explicit transaction.
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            object lngRecsAffected = new object();
            object oParams = Type.Missing;
            
            //delete report
            try
            {
                // Here the connection is opened before the 4-eyes check, so a failing check still
                // finds an open connection for the catch block to close.
                cn.Open(p_oLoggedUser.ActiveConnection);
                PasswordPolicyWeb oPasswordPolicyWeb = new PasswordPolicyWeb(p_oLoggedUser);
                // check if user can work in 4eyes
                m_Check4eyes(p_oLoggedUser, p_oReport, oPasswordPolicyWeb);
                
                cmd.ActiveConnection = cn;
                // Only the DTSREPORT row is addressed by this statement; DTSREPORTDATA is not
                // touched here.
                cmd.CommandText = "DELETE FROM DTSREPORT WHERE RPTID = ?";
                m_AppendReportIdParameter(cmd, p_oReport.elmntid);
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPasswordPolicyWeb);
                cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cmd = null;
                cn.Close();
                cn = null;
            }
            catch (Exception exc)
            {
                if (cn != null && cn.State ==(int)ObjectStateEnum.adStateOpen ) cn.Close();
                throw (exc);
            }
        }

        //**************************************************************************
        // activate report
        //**************************************************************************   

        public void ReportActivate(UMAPIUser p_oLoggedUser, Report p_oReport)
        {
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            object lngRecsAffected = new object();
            object oParams = Type.Missing;

            try
            {
                PasswordPolicyWeb oPasswordPolicyWeb = new PasswordPolicyWeb(p_oLoggedUser);
                // Activation requires the ActivateBankreport policy flag. Without it the method
                // throws before the connection is opened, so the catch block only rethrows.
                if (oPasswordPolicyWeb.ActivateBankreport == false) throw new Exception(_NO_ACTIVATION_MSG_);
                 // check if user can work in 4eyes
               m_Check4eyes(p_oLoggedUser, p_oReport, oPasswordPolicyWeb);
               
               cn.Open(p_oLoggedUser.ActiveConnection);

                cmd.ActiveConnection = cn;
                // The status constant is formatted into the SQL text, while the user code and id
                // are bound as parameters in the same order as their placeholders.
                cmd.CommandText = string.Format("UPDATE DTSREPORT SET RPTSTATUS = {0}, RPTUSERCODE = ? WHERE RPTID = ?", _STATUS_ACTIF_);
                cmd.Parameters.Append(cmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                m_AppendReportIdParameter(cmd, p_oReport.elmntid);
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPasswordPolicyWeb);
                cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cmd = null;
                cn.Close();
                cn = null;
            }
            catch (Exception exc)
            {
                if (cn != null && cn.State == (int)ObjectStateEnum.adStateOpen) cn.Close();
                throw (exc);
            }
        }

        //**************************************************************************
        // deactivate report
        //**************************************************************************   

        public void ReportDeactivate(UMAPIUser p_oLoggedUser, Report p_oReport)
        {
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            object lngRecsAffected = new object();
            object oParams = Type.Missing;

            try
            {
                PasswordPolicyWeb oPasswordPolicyWeb = new PasswordPolicyWeb(p_oLoggedUser);
                // Deactivation is gated by the same ActivateBankreport flag and message as
                // activation; only the status constant written below differs.
                if (oPasswordPolicyWeb.ActivateBankreport == false) throw new Exception(_NO_ACTIVATION_MSG_);
                           // check if user can work in 4eyes
                m_Check4eyes(p_oLoggedUser, p_oReport, oPasswordPolicyWeb);
               
               cn.Open(p_oLoggedUser.ActiveConnection)                   ;

                cmd.ActiveConnection = cn;
                // The statement is identical to ReportActivate except that it writes
                // _STATUS_INACTIF_.
                cmd.CommandText = string.Format("UPDATE DTSREPORT SET RPTSTATUS = {0}, RPTUSERCODE = ? WHERE RPTID = ?", _STATUS_INACTIF_);
                cmd.Parameters.Append(cmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
                m_AppendReportIdParameter(cmd, p_oReport.elmntid);
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPasswordPolicyWeb);
                cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cmd = null;
                cn.Close();
                cn = null;
            }
            catch (Exception exc)
            {
                if (cn != null && cn.State == (int)ObjectStateEnum.adStateOpen) cn.Close();
                throw (exc);
            }
        }

        //**************************************************************************
        // get generated report for a job
        //**************************************************************************   

        public string RptGeneratedGetFile(string p_strRptJob)
        {
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rs = null;
            object lngRecsAffected = new object();
            object oParams = Type.Missing;
            string result = "";
            try
            {
                // Generated-report access uses the DsnFi connection string instead of a user's
                // connection, and it runs no 4-eyes check.
                cn.Open(this.DsnFi);
                cmd.ActiveConnection = cn;
                // The job is returned only when its RPTID belongs to a DTSREPORT row whose RPTTYPE
                // is in the listed set; otherwise no row comes back.
                cmd.CommandText = @"SELECT RESPONSE FROM DTSSTMTRPTJOB WHERE IDJOB = ? AND RPTID in (SELECT DTSREPORT.RPTID FROM DTSREPORT WHERE DTSREPORT.RPTTYPE IN (1,2,3,4)) ";
                // The job id is bound as a fixed-length adChar of size 50.
                cmd.Parameters.Append(cmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strRptJob));
                rs = cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                for (int i = cmd.Parameters.Count - 1; i >= 0; i--) cmd.Parameters.Delete(i);
                // Only the first row is read. Both "no row" and a NULL RESPONSE give an empty
                // string.
                if (!rs.EOF) result = (DBNull.Value.Equals(rs["RESPONSE"])) ? "" : rs["RESPONSE"];
                rs.Close();
                rs = null;
                cmd = null;
                cn.Close();
                cn = null;

                return result;
            }
            catch (Exception exc)
            {
                // Diagnostic output goes to the console only when Debug is set.
                if (Debug) System.Console.WriteLine("RptGeneratedGetFile error : HResult = [" + exc.HResult + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
                if (rs != null && rs.State == (int)ObjectStateEnum.adStateOpen)
                {
                    rs.Close();
                    rs = null;
                }
                if (cn != null && cn.State == (int)ObjectStateEnum.adStateOpen) cn.Close();
                // The caller receives a new Exception carrying only the message, so the original
                // exception type and stack trace are not passed on.
                throw new Exception(exc.Message);
            }
        }

        //**************************************************************************
        // delete generated rerport
        //**************************************************************************    

        public void RptGeneratedDelete(List<string> p_listRptGen)
        {
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            object lngRecsAffected = new object();
            object oParams = Type.Missing;
            // intBegin stays non-zero while a transaction begun by BeginTrans is open, so the
            // catch block knows whether to roll back.
            int intBegin = 0;
            try
            {
                cn.Open(this.DsnFi);
                cmd.ActiveConnection = cn;
                intBegin = cn.BeginTrans();
                // Every id runs the same DELETE under one transaction, so either all listed jobs
                // are removed or none are. An empty list commits without deleting anything.
                for (int i = 0; i < p_listRptGen.Count; i++)
                {
                    // As in RptGeneratedGetFile, only jobs whose report has an RPTTYPE in the
                    // listed set are deleted; other ids match no row and are silently skipped.
                    cmd.CommandText = @"DELETE FROM DTSSTMTRPTJOB WHERE IDJOB = ? AND RPTID in (SELECT DTSREPORT.RPTID FROM DTSREPORT WHERE DTSREPORT.RPTTYPE IN (1,2,3,4)) ";
                    cmd.Parameters.Append(cmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_listRptGen[i]));
                    cmd.Execute(out lngRecsAffected, ref oParams, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    // Clearing the parameters after each id keeps exactly one bound value for the
                    // single placeholder on the next pass.
                    for (int j = cmd.Parameters.Count - 1; j >= 0; j--) cmd.Parameters.Delete(j);
                }
                cn.CommitTrans();
                // Resetting the flag after the commit keeps the catch block from calling
                // RollbackTrans on an already committed transaction if Close fails.
                intBegin = 0;
                cmd = null;
                cn.Close();
                cn = null;
            }
            catch (Exception exc)
            {
                if (Debug) System.Console.WriteLine("RptGeneratedDelete error : HResult = [" + exc.HResult + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
       
                if (cn != null && cn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    // A rollback happens only when a transaction is still pending; a failure in
                    // Open or BeginTrans leaves intBegin at zero.
                    if (intBegin != 0) cn.RollbackTrans();
                    cn.Close();
                }
                throw new Exception(exc.Message);
            }
           
        }

        #endregion

    }
}

/*
 * Implements the control procedure operations of PAY: create, update, delete, activate and
 * deactivate, each run over ADODB on the logged user's connection. Each operation first checks the
 * user's right for it. A refusal returns that right's number with the permission message, and
 * other failures are caught and returned as a fixed error number with the exception text, so
 * callers read rep.error instead of catching. Create and Update write task rows and their data
 * rows inside one transaction, finding each new row's id again by a random number and a timestamp.
 * Delete, Activate and Deactivate work through a list of ids without a transaction and report
 * which ids were done, which were not, and which failed.
 */
using ADODB;
using UMAPILib;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.ServiceModel.Web;
using System.ComponentModel.DataAnnotations;
using static UMAPILib.UmapiEnums;
using System.ServiceModel;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Creates a proc row, its ordered task rows with their data rows, and a workflow link, all
        /// in one transaction. Returns the new proc id in rep.elmntid. Any failure rolls everything
        /// back and returns error 39.
        /// </summary>
        public CtrlprocCreateRep CtrlprocCreate(CtrlprocCreateReq p_oReq)
        {
            if (Debug) Console.WriteLine("CtrlprocCreate method has been called");

            CtrlprocCreateRep rep = new CtrlprocCreateRep();
            rep.error = new Erreur();

            Connection conn = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            object records = Type.Missing;
            // Used only to make the RANDOM value that, with RECDATE, lets each row just inserted
            // be selected back to read its generated id.
            Random ransfunc = new Random();
            // Read for ActivateCtrlproc, which decides the starting STATUS of the new proc.
            PasswordPolicyWeb pwdPolicy;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_CTRLPROC_CREATE_))
                {
                    rep.error.number = _RIGHT_CTRLPROC_CREATE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                // The connection string comes from the logged user, so every statement runs with
                // that user's database session.
                conn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = conn;
                pwdPolicy = new PasswordPolicyWeb(m_oLoggedUser);

                // Begin transaction
                conn.BeginTrans();

                // Check origin
                m_CheckOrigin(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile, conn, p_oReq.product);

                // Masking with int.MaxValue clears the sign bit, so Next gets a non-negative upper
                // bound. For example, a hash of -5 becomes 2147483643. A hash of 0 makes Next(0)
                // return 0. The same value is reused for every task row of this call.
                string vRandom = ransfunc.Next(ransfunc.GetHashCode() & int.MaxValue).ToString();
                // Bound once as the RECDATE parameter, so the insert and the select that follows
                // compare the exact same timestamp.
                DateTime dt = DateTime.Now;

                // Create ctrl proc
                cmd.CommandText = string.Format("INSERT INTO DTSPAYPROC (STATUS, LABEL, VPNAME, CONTINUEAFTERTKERR, RANDOM, RECDATE) VALUES ({0}, N'{1}', N'{2}', {3}, {4}, ?)", pwdPolicy.ActivateCtrlproc ? "0" : "1", p_oReq.description.Replace("'", "''"), m_EscapeSql(p_oReq.product), p_oReq.continueafter, vRandom);
                // The parameter stays on the command after this insert. The ? in the id lookup and
                // in each task insert and select below binds to it, until it is deleted after the
                // task loop.
                cmd.Parameters.Append(cmd.CreateParameter("RECDATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, dt));
                cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                // Get proc id
                cmd.CommandText = string.Format("SELECT IDPROC FROM DTSPAYPROC WHERE VPNAME = N'{0}' AND RANDOM = {1} AND LABEL = N'{2}' AND RECDATE = ?", m_EscapeSql(p_oReq.product), vRandom, p_oReq.description.Replace("'", "''"));
                // Matches on product, random value, label and timestamp to find the row just
                // inserted. These columns must be written with the same values in the insert, or
                // the lookup fails with "Can't get proc id".
                rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdText);
                if (rs.EOF) throw (new Exception("Can't get proc id"));

                // The id is kept as a string and put straight into later statements, so it must
                // stay a plain numeric value.
                rep.elmntid = rs.Fields[0].Value.ToString(); 

                // Create tasks
                if (p_oReq.ctrlpoints != null)
                {
                    // Tasks get TASKPOS values 1, 2, 3 in request order, and every task gets the
                    // literal label "LABEL". Each new task's IDTASK is found again the same way as
                    // the proc id, then written back into the request's ctrlpoint.
                    for (int i = 0; i < p_oReq.ctrlpoints.Count; i++)
                    {
                        // Create ctrl proc task
                        cmd.CommandText = string.Format("INSERT INTO DTSPAYPROC_TASK (IDPROC, RANDOM, TASKPOS, LABEL, TASKTYPE, RECDATE) VALUES ({0}, {1}, {2}, N'{3}', {4}, ?)", rep.elmntid, vRandom, i + 1, "LABEL", p_oReq.ctrlpoints[i].type);
                        cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                        // Get task id
                        cmd.CommandText = string.Format("SELECT IDTASK FROM DTSPAYPROC_TASK WHERE IDPROC = {0} AND RANDOM = {1} AND TASKPOS = {2} AND LABEL = N'{3}' AND TASKTYPE = {4} AND RECDATE = ?", rep.elmntid, vRandom, i + 1, "LABEL", p_oReq.ctrlpoints[i].type);
                        rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdText);
                        if (rs.EOF) throw (new Exception("Can't get task id"));

                        p_oReq.ctrlpoints[i].idtask = rs.Fields[0].Value.ToString();

                        // Inside the task loop, data is null-checked only through the outer
                        // ctrlpoints test, so every ctrlpoint needs a non-null data list. A name
                        // of exactly RISKTRANSID is stored with its index appended. For example,
                        // RISKTRANSID at j = 2 is stored as RISKTRANSID2, which keeps repeated
                        // entries distinct within one task.
                        for (int j = 0; j < p_oReq.ctrlpoints[i].data.Count; j++)
                        {
                            // Add data
                            cmd.CommandText = string.Format("INSERT INTO DTSPAYPROC_TASK_DATA (IDTASK, DATANAME, TVARCHAR) VALUES ({0}, N'{1}', N'{2}')", p_oReq.ctrlpoints[i].idtask, m_EscapeSql((p_oReq.ctrlpoints[i].data[j].name == "RISKTRANSID") ? "RISKTRANSID" + j : p_oReq.ctrlpoints[i].data[j].name), m_EscapeSql(p_oReq.ctrlpoints[i].data[j].value));
                            cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                        }
                    }
                }

                // Removes the RECDATE parameter once no statement with a ? placeholder is left.
                cmd.Parameters.Delete(0);

                // Workflow IDWF
                cmd.CommandText = string.Format("INSERT INTO DTSPAYWORKFLOWPROC (IDPROC, IDWF) VALUES ({0}, {1})", rep.elmntid, p_oReq.workflow);
                // p_oReq.workflow is put into the statement unquoted, so it must be a numeric id.
                cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                // Nothing is visible to other sessions until this commit.
                conn.CommitTrans();

                // Setting conn to null after a normal close makes the finally block skip the
                // rollback on the success path.
                cmd = null;
                conn.Close();
                conn = null;

                return rep;
            }
            catch (Exception ex)
            {
                // 39 identifies a Create failure. The exception text becomes the description, for
                // example "Can't get task id".
                rep.error.number = 39;
                rep.error.description = ex.Message;
                if (Debug) Console.WriteLine("CtrlprocCreate error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return rep;
            }
            finally
            {
                // The connection is still open only when an exception left the transaction
                // uncommitted. Rolling back here undoes the proc, tasks, data and workflow rows
                // written so far.
                if (conn != null && conn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conn.RollbackTrans();
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Replaces all tasks of an existing proc in one transaction. The proc row and its workflow
        /// link are left untouched. Failures roll back and return error 40.
        /// </summary>
        public CtrlprocUpdateRep CtrlprocUpdate(CtrlprocUpdateReq p_oReq)
        {
            if (Debug) Console.WriteLine("CtrlprocUpdate method has been called");

            CtrlprocUpdateRep rep = new CtrlprocUpdateRep();
            rep.error = new Erreur();

            Connection conn = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            object records = Type.Missing;
            Random ransfunc = new Random();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_CTRLPROC_UPDATE_))
                {
                    rep.error.number = _RIGHT_CTRLPROC_UPDATE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                // Check data
                if (p_oReq.ctrlpoints == null)
                {
                    // A null ctrlpoints list returns with no error and changes nothing. It is not
                    // read as "remove all tasks".
                    return rep;
                }

                conn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = conn;

                // Begin transaction
                conn.BeginTrans();

                // Check data permission
                cmd.CommandText = string.Format("SELECT 1 FROM DTSPAYPROC WHERE VPNAME {0} AND IDPROC = N'{1}'", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile), m_EscapeSql(p_oReq.elmntid));
                rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdText);
                // The row exists only if the id names a proc whose VPNAME satisfies the condition
                // from m_OriginRights. An unknown id and a forbidden id both give this same error.
                if (rs.EOF) throw (new Exception("Data permission error"));

                // Delete tasks
                cmd.CommandText = string.Format("DELETE FROM DTSPAYPROC_TASK WHERE IDPROC = N'{0}'", m_EscapeSql(p_oReq.elmntid));
                // Every existing task of the proc is deleted before the new ones are inserted, so
                // the request must carry the full task list, not only the changes.
                cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                // Recreate tasks
                if (p_oReq.ctrlpoints != null)
                {
                    // One random value and one timestamp serve every task of this call. Each task
                    // is still found uniquely because TASKPOS differs.
                    string vRandom = ransfunc.Next(ransfunc.GetHashCode() & int.MaxValue).ToString();
                    DateTime dt = DateTime.Now;

                    for (int i = 0; i < p_oReq.ctrlpoints.Count; i++)
                    {
                        // Create ctrl proc task
                        cmd.CommandText = string.Format("INSERT INTO DTSPAYPROC_TASK (IDPROC, RANDOM, TASKPOS, LABEL, TASKTYPE, RECDATE) VALUES (N'{0}', {1}, {2}, N'{3}', {4}, ?)", m_EscapeSql(p_oReq.elmntid), vRandom, i + 1, "LABEL", p_oReq.ctrlpoints[i].type);
                        // Unlike Create, the parameter is appended per task and deleted after the
                        // lookup. The command therefore holds exactly one parameter whenever a ?
                        // statement runs.
                        cmd.Parameters.Append(cmd.CreateParameter("RECDATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 50, dt));
                        cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                        // Get task id
                        cmd.CommandText = string.Format("SELECT IDTASK FROM DTSPAYPROC_TASK WHERE IDPROC = N'{0}' AND RANDOM = {1} AND TASKPOS = {2} AND LABEL = N'{3}' AND TASKTYPE = {4} AND RECDATE = ?", m_EscapeSql(p_oReq.elmntid), vRandom, i + 1, "LABEL", p_oReq.ctrlpoints[i].type);
                        rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdText);
                        if (rs.EOF) throw (new Exception("Can't get task id"));

                        p_oReq.ctrlpoints[i].idtask = rs.Fields[0].Value.ToString();

                        // Removed before the data inserts, which have no placeholder. The next
                        // task then appends a fresh one.
                        cmd.Parameters.Delete(0);

                        // Same data rules as Create: data must be non-null, and a RISKTRANSID name
                        // gets its index appended.
                        for (int j = 0; j < p_oReq.ctrlpoints[i].data.Count; j++)
                        {
                            // Add data
                            cmd.CommandText = string.Format("INSERT INTO DTSPAYPROC_TASK_DATA (IDTASK, DATANAME, TVARCHAR) VALUES ({0}, N'{1}', N'{2}')", p_oReq.ctrlpoints[i].idtask, m_EscapeSql((p_oReq.ctrlpoints[i].data[j].name == "RISKTRANSID") ? "RISKTRANSID" + j : p_oReq.ctrlpoints[i].data[j].name), m_EscapeSql(p_oReq.ctrlpoints[i].data[j].value));
                            cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                        }
                    }
                }

                conn.CommitTrans();

                cmd = null;
                conn.Close();
                conn = null;

                return rep;
            }
            catch (Exception ex)
            {
                // 40 identifies an Update failure. The finally block then rolls back, so the old
                // tasks are restored.
                rep.error.number = 40;
                rep.error.description = ex.Message;
                if (Debug) Console.WriteLine("CtrlprocUpdate error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return rep;
            }
            finally
            {
                // Reached open only after an exception, since the success path closes the
                // connection and nulls conn first.
                if (conn != null && conn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conn.RollbackTrans();
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Deletes procs one at a time. Each delete runs on its own, with no transaction, so procs
        /// deleted before a failure stay deleted.
        /// </summary>
        public CtrlprocDeleteRep CtrlprocDelete(CtrlprocDeleteReq p_oReq)
        {
            if (Debug) Console.WriteLine("CtrlprocDelete method has been called");

            CtrlprocDeleteRep rep = new CtrlprocDeleteRep();
            rep.error = new Erreur();

            // A null or empty list returns at once with no error. The result lists are then left
            // unset.
            if (p_oReq.ctrlprocslist == null || p_oReq.ctrlprocslist.Length == 0)
            {
                return rep;
            }

            // Every id starts out as not deleted and is moved across only after its delete runs.
            // On failure, the two lists show exactly how far the loop got.
            rep.ctrlprocnotdeletedlist = new List<string>(p_oReq.ctrlprocslist);
            rep.ctrlprocdeletedlist = new List<string>();

            // Tracks the id being processed, so the catch can report which one failed.
            string vCurrentId = null;

            Connection conn = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            object records = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_CTRLPROC_DELETE_))
                {
                    rep.error.number = _RIGHT_CTRLPROC_DELETE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                conn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = conn;

                // The loop stops at the first failing id, and the ids after it are never tried.
                // For example, with ids A, B, C where B is refused, A ends up deleted, B is
                // reported in error, and B and C remain not deleted.
                for (int i = 0; i < p_oReq.ctrlprocslist.Length; i++)
                {
                    vCurrentId = p_oReq.ctrlprocslist[i];

                    // Check data permission
                    cmd.CommandText = string.Format("SELECT 1 FROM DTSPAYPROC WHERE VPNAME {0} AND IDPROC = N'{1}'", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile), m_EscapeSql(vCurrentId));
                    rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                    // The same origin-rights check as Update, run per id. A refusal stops the
                    // whole loop.
                    if (rs.EOF) throw (new Exception("Data permission error"));

                    cmd.CommandText = string.Format("DELETE FROM DTSPAYPROC WHERE IDPROC = N'{0}'", m_EscapeSql(vCurrentId));
                    // Only the DTSPAYPROC row is deleted here.
                    cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                    rep.ctrlprocdeletedlist.Add(vCurrentId);
                    // List.Remove drops only the first match. With a duplicated id, each pass
                    // removes one copy, so both copies leave the not-deleted list.
                    rep.ctrlprocnotdeletedlist.Remove(vCurrentId);
                }

                cmd = null;
                conn.Close();
                conn = null;

                return rep;
            }
            catch (Exception ex)
            {
                // Null only if the failure came before the loop, such as a connection error, and
                // then no id is blamed.
                if (vCurrentId != null)
                {
                    rep.ctrlprocinerror = vCurrentId;
                }

                rep.error.number = 41;
                rep.error.description = ex.Message;
                if (Debug) Console.WriteLine("CtrlprocDelete error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return rep;
            }
            finally
            {
                // No rollback here, because no transaction was opened.
                if (conn != null && conn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Sets STATUS to 1 for each listed proc, under the same list, permission and reporting
        /// rules as CtrlprocDelete. Failures return error 42.
        /// </summary>
        public CtrlprocActivateRep CtrlprocActivate(CtrlprocActivateReq p_oReq)
        {
            if (Debug) Console.WriteLine("CtrlprocActivate method has been called");

            CtrlprocActivateRep rep = new CtrlprocActivateRep();
            rep.error = new Erreur();

            if (p_oReq.ctrlprocslist == null || p_oReq.ctrlprocslist.Length == 0)
            {
                return rep;
            }

            rep.ctrlprocnotactivatedlist = new List<string>(p_oReq.ctrlprocslist);
            rep.ctrlprocactivatedlist = new List<string>();

            string vCurrentId = null;

            Connection conn = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            object records = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_CTRLPROC_ACTIVATE_))
                {
                    rep.error.number = _RIGHT_CTRLPROC_ACTIVATE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                // Check activation policy
                if (new PasswordPolicyWeb(m_oLoggedUser).ActivateCtrlproc == false)
                {
                    // Thrown before the connection opens, so vCurrentId is still null and no id is
                    // reported in error. Every id stays in the not-activated list.
                    throw (new Exception("Activation is disabled"));
                }

                conn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = conn;

                for (int i = 0; i < p_oReq.ctrlprocslist.Length; i++)
                {
                    vCurrentId = p_oReq.ctrlprocslist[i];

                    // Check data permission
                    cmd.CommandText = string.Format("SELECT 1 FROM DTSPAYPROC WHERE VPNAME {0} AND IDPROC = N'{1}'", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile), m_EscapeSql(vCurrentId));
                    rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                    if (rs.EOF) throw (new Exception("Data permission error"));

                    // STATUS 1 is the value Create gives a new proc when the activation policy is
                    // off.
                    cmd.CommandText = string.Format("UPDATE DTSPAYPROC SET STATUS = 1 WHERE IDPROC = N'{0}'", m_EscapeSql(vCurrentId));
                    cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                    rep.ctrlprocactivatedlist.Add(vCurrentId);
                    rep.ctrlprocnotactivatedlist.Remove(vCurrentId);
                }

                cmd = null;
                conn.Close();
                conn = null;

                return rep;
            }
            catch (Exception ex)
            {
                if (vCurrentId != null)
                {
                    // The id reported here is the one that failed. Ids before it are already
                    // activated, and the change to them persists.
                    rep.ctrlprocinerror = vCurrentId;
                }

                rep.error.number = 42;
                rep.error.description = ex.Message;
                if (Debug) Console.WriteLine("CtrlprocActivate error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return rep;
            }
            finally
            {
                if (conn != null && conn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Sets STATUS to 0 for each listed proc, under the same rules as CtrlprocActivate.
        /// Failures return error 43.
        /// </summary>
        public CtrlprocDeactivateRep CtrlprocDeactivate(CtrlprocDeactivateReq p_oReq)
        {
            if (Debug) Console.WriteLine("CtrlprocDeactivate method has been called");

            CtrlprocDeactivateRep rep = new CtrlprocDeactivateRep();
            rep.error = new Erreur();

            if (p_oReq.ctrlprocslist == null || p_oReq.ctrlprocslist.Length == 0)
            {
                return rep;
            }

            rep.ctrlprocnotdeactivatedlist = new List<string>(p_oReq.ctrlprocslist);
            rep.ctrlprocdeactivatedlist = new List<string>();

            string vCurrentId = null;

            Connection conn = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            object records = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_CTRLPROC_DEACTIVATE_))
                {
                    rep.error.number = _RIGHT_CTRLPROC_DEACTIVATE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                // Check activation policy
                if (new PasswordPolicyWeb(m_oLoggedUser).ActivateCtrlproc == false)
                {
                    // Deactivation is gated by the same ActivateCtrlproc policy as activation.
                    // When it is off, no proc can be moved in either direction.
                    throw (new Exception("Activation is disabled"));
                }

                conn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = conn;

                for (int i = 0; i < p_oReq.ctrlprocslist.Length; i++)
                {
                    vCurrentId = p_oReq.ctrlprocslist[i];

                    // Check data permission
                    cmd.CommandText = string.Format("SELECT 1 FROM DTSPAYPROC WHERE VPNAME {0} AND IDPROC = N'{1}'", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile), m_EscapeSql(vCurrentId));
                    rs = cmd.Execute(out records, Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                    if (rs.EOF) throw (new Exception("Data permission error"));

                    // STATUS 0 is the value Create gives a new proc when the activation policy is
                    // on, so such a proc starts out as it would after this call.
                    cmd.CommandText = string.Format("UPDATE DTSPAYPROC SET STATUS = 0 WHERE IDPROC = N'{0}'", m_EscapeSql(vCurrentId));
                    cmd.Execute(out records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                    rep.ctrlprocdeactivatedlist.Add(vCurrentId);
                    rep.ctrlprocnotdeactivatedlist.Remove(vCurrentId);
                }

                cmd = null;
                conn.Close();
                conn = null;

                return rep;
            }
            catch (Exception ex)
            {
                if (vCurrentId != null)
                {
                    rep.ctrlprocinerror = vCurrentId;
                }

                rep.error.number = 43;
                rep.error.description = ex.Message;
                if (Debug) Console.WriteLine("CtrlprocDeactivate error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return rep;
            }
            finally
            {
                if (conn != null && conn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conn.Close();
                }
            }
        }

        // Escape a value placed inside a quoted SQL literal
        private static string m_EscapeSql(string p_strValue)
        {
            // Doubles each single quote, so "it's" becomes "it''s", and passes null through
            // unchanged. The caller must supply the surrounding N'...' quotes.
            return p_strValue == null ? null : p_strValue.Replace("'", "''");
        }
    }
}

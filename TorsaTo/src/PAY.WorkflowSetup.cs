/*
 * Implements create, update, delete, activate and deactivate for rows of the DTSPAYWORKFLOW table,
 * each as a service method that checks a user right, opens an ADO connection from the logged
 * user's connection string and returns a reply whose error is left unset, set to the right's
 * number, or set to a fixed per-method code. Each method runs its SQL on one reused Command,
 * appending positional parameters through m_AddWorkflowParameter and emptying them with
 * m_ClearWorkflowParameters between statements. Update, delete and the status changes first
 * confirm the row passes the PAYWORKFLOW profile's VPNAME filter. Only creation runs inside a
 * transaction.
 */
using System;
using ADODB;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Web;
using System.ComponentModel.DataAnnotations;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        #region Workflow

        /// <summary>
        /// Inserts one workflow and returns its IDWF in elmntid. The insert and the lookup that
        /// finds the new id share one transaction, so the lookup sees the uncommitted row and a
        /// failure in either step undoes the insert.
        /// </summary>
        public PAY.WorkflowCreateRep WorkflowCreate(PAY.WorkflowCreateReq p_oReq)
        {
            if (Debug) Console.WriteLine("WorkflowCreate method has been called");
            PAY.WorkflowCreateRep oRep = new PAY.WorkflowCreateRep();
            // Tells the finally block whether a rollback is needed; it is true only between
            // BeginTrans and CommitTrans.
            bool bInTrans = false;
            oRep.error = new PAY.Erreur();
            ADODB.Connection pConnection = new Connection();
            ADODB.Command pCommand = new Command();
            ADODB.Recordset pRecordset = new Recordset();
            object nbAssoc = Type.Missing;

            try
            {
                // A user lacking the right gets the right's own number as error number and the
                // fixed permission message; nothing has been opened yet, so the finally has
                // nothing to close.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_WORKFLOW_CREATE_))
                {
                    oRep.error.number = _RIGHT_WORKFLOW_CREATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                pConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                pCommand.ActiveConnection = pConnection;

                // Gives the folder exactly one leading backslash and no trailing one. For example
                // " data\in\\ " becomes "\data\in", while "\" or an empty string ends up empty.
                p_oReq.folder = p_oReq.folder.Trim();
                if (!p_oReq.folder.StartsWith("\\")) p_oReq.folder = "\\" + p_oReq.folder;
                while (p_oReq.folder.EndsWith("\\")) p_oReq.folder = p_oReq.folder.Substring(0, p_oReq.folder.Length - 1);

                // Read before the transaction starts; its ActivateWorkflow flag decides the
                // starting STATUS below.
                UMAPILib.PasswordPolicyWeb pPasswordPolicyWeb = new UMAPILib.PasswordPolicyWeb(m_oLoggedUser);

                pCommand.ActiveConnection = pConnection;
                pConnection.BeginTrans();
                bInTrans = true;

                // m_CheckOrigin runs inside the transaction with the requested product; if it
                // throws, the catch records error 33 and the finally rolls back, so the insert
                // never runs.
                m_CheckOrigin(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYWORKFLOW"].Profile, pConnection, p_oReq.product);

                // One timestamp is bound both to the inserted RECDATE and to the lookup below, so
                // the lookup can match the row just written.
                DateTime now = DateTime.Now;

                // STATUS goes into the SQL text: 0 when the policy enables activation, so the
                // workflow waits for WorkflowActivate, which writes 1, and 1 otherwise. Every
                // other column uses a ? marker; markers bind by position, so the Append order
                // below must follow the column list, and the parameter names are only labels.
                pCommand.CommandText = String.Format("INSERT INTO DTSPAYWORKFLOW (STATUS, FMTFAMTYPE, FMTFORMAT, LABEL, VPNAME, WORKGROUP, BASEFOLDER, CTRLAF, CANCELFILEAFTERAF, CLEANFILEAFTERAF, MODDATAFILE, POSTCTRL, CODSESSION, CODCONNEXION, DISPOFOLDER, RECDATE) VALUES ({0}, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                    pPasswordPolicyWeb.ActivateWorkflow ? "0" : "1");
                m_AddWorkflowParameter(pCommand, "FMTFAMTYPE", p_oReq.sens);
                m_AddWorkflowParameter(pCommand, "FMTFORMAT", p_oReq.format);
                m_AddWorkflowParameter(pCommand, "LABEL", p_oReq.description);
                m_AddWorkflowParameter(pCommand, "VPNAME", p_oReq.product);
                // WORKGROUP comes from the logged user, not from the request.
                m_AddWorkflowParameter(pCommand, "WORKGROUP", m_oLoggedUser.Workgroup);
                m_AddWorkflowParameter(pCommand, "BASEFOLDER", p_oReq.folder);
                m_AddWorkflowParameter(pCommand, "CTRLAF", p_oReq.ctrlaf);
                m_AddWorkflowParameter(pCommand, "CANCELFILEAFTERAF", p_oReq.cancelfileafteraf);
                m_AddWorkflowParameter(pCommand, "CLEANFILEAFTERAF", p_oReq.cleanfileafteraf);
                m_AddWorkflowParameter(pCommand, "MODDATAFILE", p_oReq.donmod);
                m_AddWorkflowParameter(pCommand, "POSTCTRL", p_oReq.suite);
                m_AddWorkflowParameter(pCommand, "CODSESSION", p_oReq.suitesession);
                m_AddWorkflowParameter(pCommand, "CODCONNEXION", p_oReq.suiteconnexion);
                m_AddWorkflowParameter(pCommand, "DISPOFOLDER", p_oReq.suitefolder);
                // RECDATE is the only parameter bound as a timestamp; all the others go through
                // m_AddWorkflowParameter as text.
                pCommand.Parameters.Append(pCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, now));
                pCommand.Execute(out nbAssoc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                // The INSERT's fifteen parameters must be removed first, or the lookup's five
                // markers would bind to the first five insert values.
                m_ClearWorkflowParameters(pCommand);
                // The new id is found by product, format, label, workgroup and the exact RECDATE.
                // If several rows match, only the first returned is used; if none match, elmntid
                // stays unset and no error is raised.
                pCommand.CommandText = "SELECT IDWF FROM DTSPAYWORKFLOW WHERE VPNAME = ? AND FMTFORMAT = ? AND LABEL = ? AND WORKGROUP = ? AND RECDATE = ?";
                m_AddWorkflowParameter(pCommand, "VPNAME", p_oReq.product);
                m_AddWorkflowParameter(pCommand, "FMTFORMAT", p_oReq.format);
                m_AddWorkflowParameter(pCommand, "LABEL", p_oReq.description);
                m_AddWorkflowParameter(pCommand, "WORKGROUP", m_oLoggedUser.Workgroup);
                pCommand.Parameters.Append(pCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, now));
                pRecordset = pCommand.Execute(out nbAssoc, Type.Missing, -1);
                if (!pRecordset.EOF) oRep.elmntid = pRecordset.Fields[0].Value.ToString();

                pConnection.CommitTrans();
                bInTrans = false;
                // Nulling the connection tells the finally that cleanup is already done.
                pCommand = null;
                pConnection.Close();
                pConnection = null;
            }
            catch (Exception e)
            {
                // Any failure after the permission check, including one from m_CheckOrigin, is
                // reported as 33 with the exception text.
                oRep.error.number = 33;
                oRep.error.description = e.Message;
                if (Debug) Console.WriteLine("WorkflowCreate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = ["
                   + e.StackTrace + "]");
            }
            finally
            {
                // On success, pConnection has already been set to null, so this branch runs only
                // after an exception while the connection is open. If the transaction has begun,
                // the uncommitted INSERT is then rolled back. After the early permission return the
                // connection was never opened, so State is not open and this is skipped.
                if ((pConnection != null) && (pConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen))
                {
                    if (bInTrans) pConnection.RollbackTrans();
                    pConnection.Close();
                }
            }
            return oRep;
        }

        /// <summary>
        /// Changes only the columns whose request field is non-null on the workflow named by
        /// elmntid, after checking that the row passes the VPNAME filter. Runs as two statements
        /// without a transaction; any exception, including the failed check, gives error 34.
        /// </summary>
        public PAY.WorkflowUpdateRep WorkflowUpdate(PAY.WorkflowUpdateReq p_oReq)
        {
            if (Debug) Console.WriteLine("WorkflowUpdate method has been called");
            TorsaTo.PAY.WorkflowUpdateRep oRep = new PAY.WorkflowUpdateRep();
            oRep.error = new PAY.Erreur();
            ADODB.Connection pConnection = new Connection();
            ADODB.Command pCommand = new Command();
            ADODB.Recordset pRecordset = new Recordset();
            object nbAssoc = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_WORKFLOW_UPDATE_))
                {
                    oRep.error.number = _RIGHT_WORKFLOW_UPDATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                pConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                pCommand.ActiveConnection = pConnection;

                // A null folder means leave BASEFOLDER unchanged, so it is normalized, by the same
                // rules as in WorkflowCreate, only when given.
                if (p_oReq.folder != null)
                {
                    p_oReq.folder = p_oReq.folder.Trim();
                    if (!p_oReq.folder.StartsWith("\\")) p_oReq.folder = "\\" + p_oReq.folder;
                    while (p_oReq.folder.EndsWith("\\")) p_oReq.folder = p_oReq.folder.Substring(0, p_oReq.folder.Length - 1);
                }

                pCommand.ActiveConnection = pConnection;
                // m_OriginRights supplies the condition written after VPNAME, derived from the
                // PAYWORKFLOW widget profile. If no row comes back, whether the id is unknown or
                // its product fails that condition, the update aborts with "Data permission
                // error".
                pCommand.CommandText = String.Format("SELECT 1 FROM DTSPAYWORKFLOW WHERE VPNAME {0} AND IDWF = ?", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYWORKFLOW"].Profile));
                m_AddWorkflowParameter(pCommand, "IDWF", p_oReq.elmntid);
                if (pCommand.Execute(out nbAssoc, Type.Missing, -1).EOF)
                {
                    throw new Exception("Data permission error");
                }

                // Removes the check's IDWF parameter so the UPDATE parameters start at the first
                // marker.
                m_ClearWorkflowParameters(pCommand);
                // The no-op RECDATE = RECDATE lets each optional column be appended with a leading
                // comma and keeps the SQL valid when every field is null. With only description
                // and folder set, the text becomes UPDATE DTSPAYWORKFLOW SET RECDATE = RECDATE,
                // LABEL = ?, BASEFOLDER = ? WHERE IDWF = ?, bound in order to LABEL, BASEFOLDER
                // and IDWF.
                pCommand.CommandText = "UPDATE DTSPAYWORKFLOW SET RECDATE = RECDATE";
                // Each block adds its marker and its parameter together, keeping markers and
                // positional parameters in step. An empty string is not null, so it overwrites the
                // column with an empty value.
                if (p_oReq.sens != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", FMTFAMTYPE = ?";
                    m_AddWorkflowParameter(pCommand, "FMTFAMTYPE", p_oReq.sens);
                }
                if (p_oReq.format != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", FMTFORMAT = ?";
                    m_AddWorkflowParameter(pCommand, "FMTFORMAT", p_oReq.format);
                }
                if (p_oReq.description != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", LABEL = ?";
                    m_AddWorkflowParameter(pCommand, "LABEL", p_oReq.description);
                }
                if (p_oReq.folder != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", BASEFOLDER = ?";
                    m_AddWorkflowParameter(pCommand, "BASEFOLDER", p_oReq.folder);
                }
                if (p_oReq.ctrlaf != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", CTRLAF = ?";
                    m_AddWorkflowParameter(pCommand, "CTRLAF", p_oReq.ctrlaf);
                }
                if (p_oReq.cancelfileafteraf != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", CANCELFILEAFTERAF = ?";
                    m_AddWorkflowParameter(pCommand, "CANCELFILEAFTERAF", p_oReq.cancelfileafteraf);
                }
                if (p_oReq.cleanfileafteraf != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", CLEANFILEAFTERAF = ?";
                    m_AddWorkflowParameter(pCommand, "CLEANFILEAFTERAF", p_oReq.cleanfileafteraf);
                }
                if (p_oReq.donmod != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", MODDATAFILE = ?";
                    m_AddWorkflowParameter(pCommand, "MODDATAFILE", p_oReq.donmod);
                }
                if (p_oReq.suite != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", POSTCTRL = ?";
                    m_AddWorkflowParameter(pCommand, "POSTCTRL", p_oReq.suite);
                }
                if (p_oReq.suitesession != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", CODSESSION = ?";
                    m_AddWorkflowParameter(pCommand, "CODSESSION", p_oReq.suitesession);
                }
                if (p_oReq.suiteconnexion != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", CODCONNEXION = ?";
                    m_AddWorkflowParameter(pCommand, "CODCONNEXION", p_oReq.suiteconnexion);
                }
                if (p_oReq.suitefolder != null)
                {
                    pCommand.CommandText = pCommand.CommandText + ", DISPOFOLDER = ?";
                    m_AddWorkflowParameter(pCommand, "DISPOFOLDER", p_oReq.suitefolder);
                }
                // IDWF is appended last to match the final marker.
                pCommand.CommandText = pCommand.CommandText + " WHERE IDWF = ?";
                m_AddWorkflowParameter(pCommand, "IDWF", p_oReq.elmntid);
                pCommand.Execute(out nbAssoc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                pCommand = null;
                pConnection.Close();
                pConnection = null;
            }
            catch (Exception e)
            {
                oRep.error.number = 34;
                oRep.error.description = e.Message;
                if (Debug) Console.WriteLine("WorkflowUpdate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = ["
                   + e.StackTrace + "]");
            }
            finally
            {
                // No rollback exists here: there is no transaction, and the UPDATE is the last
                // statement, so a failure means it did not run.
                if ((pConnection != null) && (pConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen))
                {
                    pConnection.Close();
                }
            }
            return oRep;
        }

        /// <summary>
        /// Deletes each listed workflow in order, stopping at the first failure. No transaction
        /// wraps the loop, so deletions made before a failure stay done; the reply lists show which
        /// ids were and were not deleted, and workflowinerror names the id being processed when the
        /// exception occurred. Errors give number 35.
        /// </summary>
        public PAY.WorkflowDeleteRep WorkflowDelete(PAY.WorkflowDeleteReq p_oReq)
        {
            if (Debug) Console.WriteLine("WorkflowDelete method has been called");
            TorsaTo.PAY.WorkflowDeleteRep oRep = new PAY.WorkflowDeleteRep();
            oRep.error = new PAY.Erreur();

            // An empty or null list returns at once with no error and with both reply lists left
            // null.
            if ((p_oReq.workflowslist == null) || (p_oReq.workflowslist.Length == 0)) return oRep;

            // Every id starts as not deleted and moves to the deleted list only after its DELETE
            // runs, so on failure the failing id and all later ones remain in
            // workflownotdeletedlist; after a refused right it holds the whole list.
            oRep.workflownotdeletedlist = new System.Collections.Generic.List<string>(p_oReq.workflowslist);
            oRep.workflowdeletedlist = new System.Collections.Generic.List<string>();
            // Stays null until the loop starts, so a failure in Open leaves workflowinerror unset.
            string strWorkflowId = null;

            ADODB.Connection pConnection = new Connection();
            ADODB.Command pCommand = new Command();
            ADODB.Recordset pRecordset = new Recordset();
            object nbAssoc = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_WORKFLOW_DELETE_))
                {
                    oRep.error.number = _RIGHT_WORKFLOW_DELETE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                pConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                pCommand.ActiveConnection = pConnection;

                for (int i = 0; i < p_oReq.workflowslist.Length; i++)
                {
                    strWorkflowId = p_oReq.workflowslist[i];
                    // Clears the previous iteration's IDWF parameter before the check adds the new
                    // one.
                    m_ClearWorkflowParameters(pCommand);
                    pCommand.CommandText = String.Format("SELECT 1 FROM DTSPAYWORKFLOW WHERE VPNAME {0} AND IDWF = ?", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYWORKFLOW"].Profile));
                    m_AddWorkflowParameter(pCommand, "IDWF", strWorkflowId);
                    if (pCommand.Execute(out nbAssoc, Type.Missing, -1).EOF)
                    {
                        throw new Exception("Data permission error");
                    }

                    // The IDWF parameter bound for the check is still on the Command and binds to
                    // this statement's single marker, which is why nothing is cleared between the
                    // two statements.
                    pCommand.CommandText = "DELETE FROM DTSPAYWORKFLOW WHERE IDWF = ?";
                    pCommand.Execute(out nbAssoc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                    oRep.workflowdeletedlist.Add(strWorkflowId);
                    // Remove drops only the first equal entry. An id listed twice fails on its
                    // second pass, because the check no longer finds the deleted row.
                    oRep.workflownotdeletedlist.Remove(strWorkflowId);
                }

                pCommand = null;
                pConnection.Close();
                pConnection = null;
            }
            catch (Exception e)
            {
                if (strWorkflowId != null) oRep.workflowinerror = strWorkflowId;
                oRep.error.number = 35;
                oRep.error.description = e.Message;
                if (Debug) Console.WriteLine("WorkflowDelete error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = ["
                   + e.StackTrace + "]");
            }
            finally
            {
                // No rollback: rows deleted before the failure remain deleted.
                if ((pConnection != null) && (pConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen))
                {
                    pConnection.Close();
                }
            }
            return oRep;
        }

        /// <summary>
        /// Sets STATUS to 1 for each listed workflow, with the same per-id check,
        /// stop-on-first-failure behaviour and reply lists as WorkflowDelete. Besides the right,
        /// the password policy must enable activation. Errors give number 36.
        /// </summary>
        public PAY.WorkflowActivateRep WorkflowActivate(PAY.WorkflowActivateReq p_oReq)
        {
            if (Debug) Console.WriteLine("WorkflowActivate method has been called");
            PAY.WorkflowActivateRep oRep = new PAY.WorkflowActivateRep();
            oRep.error = new PAY.Erreur();

            if ((p_oReq.workflowslist == null) || (p_oReq.workflowslist.Length == 0)) return oRep;

            oRep.workflownotactivatedlist = new System.Collections.Generic.List<string>(p_oReq.workflowslist);
            oRep.workflowactivatedlist = new System.Collections.Generic.List<string>();
            string strWorkflowId = null;

            ADODB.Connection pConnection = new Connection();
            ADODB.Command pCommand = new Command();
            ADODB.Recordset pRecordset = new Recordset();
            object nbAssoc = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_WORKFLOW_ACTIVATE_))
                {
                    oRep.error.number = _RIGHT_WORKFLOW_ACTIVATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                UMAPILib.PasswordPolicyWeb pPasswordPolicyWeb = new UMAPILib.PasswordPolicyWeb(m_oLoggedUser);
                // With activation disabled, the call fails with error 36 before any connection is
                // opened, and every id stays in the not-activated list.
                if (!(pPasswordPolicyWeb.ActivateWorkflow))
                {
                    throw new Exception("Activation is disabled");
                }

                pConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                pCommand.ActiveConnection = pConnection;

                for (int i = 0; i < p_oReq.workflowslist.Length; i++)
                {
                    strWorkflowId = p_oReq.workflowslist[i];
                    m_ClearWorkflowParameters(pCommand);
                    pCommand.CommandText = String.Format("SELECT 1 FROM DTSPAYWORKFLOW WHERE VPNAME {0} AND IDWF = ?", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYWORKFLOW"].Profile));
                    m_AddWorkflowParameter(pCommand, "IDWF", strWorkflowId);
                    if (pCommand.Execute(out nbAssoc, Type.Missing, -1).EOF)
                    {
                        throw new Exception("Data permission error");
                    }

                    // Reuses the check's IDWF parameter as WorkflowDelete does. An already active
                    // workflow is rewritten with the same value and still reported as activated.
                    pCommand.CommandText = "UPDATE DTSPAYWORKFLOW SET STATUS = 1 WHERE IDWF = ?";
                    pCommand.Execute(out nbAssoc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                    oRep.workflowactivatedlist.Add(strWorkflowId);
                    oRep.workflownotactivatedlist.Remove(strWorkflowId);
                }

                pCommand = null;
                pConnection.Close();
                pConnection = null;
            }
            catch (Exception e)
            {
                if (strWorkflowId != null) oRep.workflowinerror = strWorkflowId;
                oRep.error.number = 36;
                oRep.error.description = e.Message;
                if (Debug) Console.WriteLine("WorkflowActivate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = ["
                   + e.StackTrace + "]");
            }
            finally
            {
                if ((pConnection != null) && (pConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen))
                {
                    pConnection.Close();
                }
            }
            return oRep;
        }

        /// <summary>
        /// Counterpart of WorkflowActivate that writes STATUS 0, using error 37 and the same policy
        /// requirement, so deactivation is refused while the policy disables activation.
        /// </summary>
        public PAY.WorkflowDeactivateRep WorkflowDeactivate(PAY.WorkflowDeactivateReq p_oReq)
        {
            if (Debug) Console.WriteLine("WorkflowDeactivate method has been called");
            PAY.WorkflowDeactivateRep oRep = new PAY.WorkflowDeactivateRep();
            oRep.error = new PAY.Erreur();

            if ((p_oReq.workflowslist == null) || (p_oReq.workflowslist.Length == 0)) return oRep;

            oRep.workflownotdeactivatedlist = new System.Collections.Generic.List<string>(p_oReq.workflowslist);
            oRep.workflowdeactivatedlist = new System.Collections.Generic.List<string>();
            string strWorkflowId = null;

            ADODB.Connection pConnection = new Connection();
            ADODB.Command pCommand = new Command();
            ADODB.Recordset pRecordset = new Recordset();
            object nbAssoc = Type.Missing;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_WORKFLOW_DEACTIVATE_))
                {
                    oRep.error.number = _RIGHT_WORKFLOW_DEACTIVATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                UMAPILib.PasswordPolicyWeb pPasswordPolicyWeb = new UMAPILib.PasswordPolicyWeb(m_oLoggedUser);
                if (!(pPasswordPolicyWeb.ActivateWorkflow))
                {
                    throw new Exception("Activation is disabled");
                }

                pConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                pCommand.ActiveConnection = pConnection;

                for (int i = 0; i < p_oReq.workflowslist.Length; i++)
                {
                    strWorkflowId = p_oReq.workflowslist[i];
                    m_ClearWorkflowParameters(pCommand);
                    pCommand.CommandText = String.Format("SELECT 1 FROM DTSPAYWORKFLOW WHERE VPNAME {0} AND IDWF = ?", m_OriginRights(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYWORKFLOW"].Profile));
                    m_AddWorkflowParameter(pCommand, "IDWF", strWorkflowId);
                    if (pCommand.Execute(out nbAssoc, Type.Missing, -1).EOF)
                    {
                        throw new Exception("Data permission error");
                    }

                    // 0 is also the status WorkflowCreate gives new workflows when activation is
                    // enabled, so a deactivated workflow carries the same STATUS as one awaiting
                    // its first activation.
                    pCommand.CommandText = "UPDATE DTSPAYWORKFLOW SET STATUS = 0 WHERE IDWF = ?";
                    pCommand.Execute(out nbAssoc, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                    oRep.workflowdeactivatedlist.Add(strWorkflowId);
                    oRep.workflownotdeactivatedlist.Remove(strWorkflowId);
                }

                pCommand = null;
                pConnection.Close();
                pConnection = null;
            }
            catch (Exception e)
            {
                if (strWorkflowId != null) oRep.workflowinerror = strWorkflowId;
                oRep.error.number = 37;
                oRep.error.description = e.Message;
                if (Debug) Console.WriteLine("WorkflowDeactivate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = ["
                   + e.StackTrace + "]");
            }
            finally
            {
                if ((pConnection != null) && (pConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen))
                {
                    pConnection.Close();
                }
            }
            return oRep;
        }

        /// <summary>
        /// Appends one input parameter typed as a wide-character string whatever the value's type:
        /// null becomes an empty string and anything else its ToString text. The size is the text
        /// length with a minimum of 1, since a variable-length parameter needs a positive size;
        /// "ABC" gets size 3, while null or "" gets size 1. Parameters are positional, so callers
        /// must append them in the order of the ? markers.
        /// </summary>
        private static void m_AddWorkflowParameter(ADODB.Command p_oCommand, string p_strName, object p_oValue)
        {
            string strValue = (p_oValue == null) ? "" : p_oValue.ToString();
            p_oCommand.Parameters.Append(p_oCommand.CreateParameter(p_strName, ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(strValue.Length, 1), strValue));
        }

        /// <summary>
        /// Deletes the first parameter until none remain, so the shared Command can take a
        /// statement with a new set of markers; callers run it between statements to keep earlier
        /// values from binding to later markers.
        /// </summary>
        private static void m_ClearWorkflowParameters(ADODB.Command p_oCommand)
        {
            while (p_oCommand.Parameters.Count > 0) p_oCommand.Parameters.Delete(0);
        }

        #endregion Workflow

    }
}

/*
 * Returns the payment workflow definitions the logged-in user may see, as a web service operation.
 * It first checks the workflow access right, then uses the web workgroup's PAYWORKFLOW widget
 * profile to build a product filter. It queries DTSPAYWORKFLOW through ADODB, with a per-row
 * subquery counting each workflow's procedures, and maps every record into a Workflow. If the
 * request asks for filters, it also attaches the session/connection list. Failures never
 * propagate: they come back in the reply's error object.
 */
using ADODB;
using TorsaTo;
using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Compression;
using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Xml.Serialization;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
	// Methods
	[SwaggerWcfTag("DTS - PAYMENT")]
	public PAY.WorkflowListRep WorkflowList(PAY.WorkflowListReq p_oReq)
	{
            if (Debug) { Console.WriteLine("WorkflowList method has been called"); }
            // The reply starts with an empty error and an empty list, so every return path has
            // non-null error and workflows members, including permission denial and exceptions.
            PAY.WorkflowListRep pPWorkflowListRep = new PAY.WorkflowListRep
            {
                error = new PAY.Erreur(),
                workflows = new List<PAY.Workflow>()
            };
            ADODB.Connection objConnection = new ADODB.ConnectionClass();
            ADODB.Command objCommand = new ADODB.CommandClass();
            ADODB.Recordset objRecordSet = new ADODB.RecordsetClass();
            object RecordsAffected = Type.Missing;
            try
            {
                // The right is checked before any connection is opened, and a denial reports the
                // right's own code as the error number.
                if (!this.m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_WORKFLOW_ACCESS_))
                {
                    pPWorkflowListRep.error.number = _RIGHT_WORKFLOW_ACCESS_;
                    pPWorkflowListRep.error.description = _PERMISSION_ERROR_MSG_;
                    return pPWorkflowListRep;
                }
                // Both dictionary lookups throw if the workgroup or the PAYWORKFLOW entry is
                // absent; the catch below turns that into error 32.
                pPWorkflowListRep.widgetprofile = m_dicWidgetInfo[this.m_strWebWorkgroup].DicoWidgetInfos["PAYWORKFLOW"].Profile;
                string strProfileRights = this.m_OriginRights(pPWorkflowListRep.widgetprofile);
                objConnection.Open(this.m_oLoggedUser.ActiveConnection, "", "", -1);
                objCommand.ActiveConnection = objConnection;
                // The rights string is appended straight after VPNAME, so it must be a complete
                // condition tail such as a comparison or IN list.
                objCommand.CommandText = $"SELECT IDWF, LABEL, FMTFAMTYPE, FMTFORMAT, CTRLAF, MODDATAFILE, POSTCTRL, CODSESSION, CODCONNEXION, DISPOFOLDER, STATUS, BASEFOLDER, CANCELFILEAFTERAF, CLEANFILEAFTERAF, VPNAME, (SELECT COUNT(*) FROM DTSPAYWORKFLOWPROC P WHERE P.IDWF = DTSPAYWORKFLOW.IDWF) AS NBPROCS FROM DTSPAYWORKFLOW WHERE VPNAME {strProfileRights}";
                object Parameters = Type.Missing;
                Recordset objRecords = objCommand.Execute(out RecordsAffected, ref Parameters, -1);
                while (!objRecords.EOF)
                {
                    // Only CODSESSION, CODCONNEXION, DISPOFOLDER and BASEFOLDER are tested for
                    // DBNull and mapped to an empty string before trimming. STATUS becomes active
                    // whenever it is nonzero.
                    PAY.Workflow workflow = new PAY.Workflow
                    {
                        elmntid = objRecords["IDWF"].ToString(),
                        description = objRecords["LABEL"].Trim(),
                        sens = objRecords["FMTFAMTYPE"].ToString(),
                        format = objRecords["FMTFORMAT"].Trim(),
                        ctrlaf = objRecords["CTRLAF"].ToString(),
                        donmod = objRecords["MODDATAFILE"].ToString(),
                        suite = objRecords["POSTCTRL"].ToString(),
                        suitesession = DBNull.Value.Equals(objRecords["CODSESSION"]) ? "" : objRecords["CODSESSION"].Trim(),
                        suiteconnexion = DBNull.Value.Equals(objRecords["CODCONNEXION"]) ? "" : objRecords["CODCONNEXION"].Trim(),
                        suitefolder = DBNull.Value.Equals(objRecords["DISPOFOLDER"]) ? "" : objRecords["DISPOFOLDER"].Trim(),
                        active = objRecords["STATUS"] != 0,
                        folder = DBNull.Value.Equals(objRecords["BASEFOLDER"]) ? "" : objRecords["BASEFOLDER"].Trim(),
                        cancelfileafteraf = objRecords["CANCELFILEAFTERAF"].ToString(),
                        cleanfileafteraf = objRecords["CLEANFILEAFTERAF"].ToString(),
                        product = objRecords["VPNAME"].Trim(),
                        nbprocs = objRecords["NBPROCS"].ToString()
                    };
                    pPWorkflowListRep.workflows.Add(workflow);
                    objRecords.MoveNext();
                }
                // When filters are not requested, sescnx stays null. Without a federated user it
                // is an empty list instead.
                if (p_oReq.bGetFiltersList)
                {
                    if (m_oFederatedUser != null)
                    { pPWorkflowListRep.sescnx = m_SessionConnexionList(); }
                    else
                    { pPWorkflowListRep.sescnx = new List<PAY.SessionConnexion>(); }
                }
                // On success the connection is closed and set to null here, so the finally block
                // skips a second Close.
                objCommand = null;
                objConnection.Close();
                objConnection = null;
                return pPWorkflowListRep;
            }
            catch (Exception err)
            {
                // Every exception maps to error 32. Workflows added before the failure stay in the
                // reply.
                pPWorkflowListRep.error.number = 32;
                pPWorkflowListRep.error.description = err.Message;
                if (Debug) { Console.WriteLine($"WorkflowList error : HResult = [{err.HResult}] ,Message = [{err.Message}], StackTrace = [{err.StackTrace}]"); }
                return pPWorkflowListRep;
            }
            finally
            {
                // The open-state test covers exceptions thrown after Open, and avoids calling
                // Close on a connection that never opened.
                if (objConnection != null && objConnection.State == (int)ObjectStateEnum.adStateOpen)
                    objConnection.Close();
            }
        }
    }
}

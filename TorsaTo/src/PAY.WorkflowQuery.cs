/*
 * Loads every workflow row from the DTSPAYWORKFLOW table over an ADODB connection opened with the
 * logged-in user's connection string, and maps each row to a Workflow object. If anything fails,
 * the connection is closed when it is open and the exception is passed to the caller.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Activation;
using System.Security.Cryptography;
using System.Runtime.Remoting;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;
using UMAPILib;
using ADODB;
using System.Web;
using System.ServiceModel.Web;
using ZALDALIN;
using DTSCOMMONPAY;
using DALLEMEX;
using CYVOVO;
using AntiFraude = SELLATOR;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        // ************************************ Private members ************************************
        
        // Workflow
        private List<Workflow> m_WorkflowList()
        {
            List<Workflow> oWFList = new List<Workflow>();

            // Connection SQL
            Connection oCnx = new Connection();
            Command oCmd = new Command();
            oCmd.ActiveConnection = oCnx;

            // Recordset SQL
            Recordset oRsRecord = null;

            try
            {
                // The user name and password arguments are empty, so any credentials must come
                // from the user's connection string.
                oCnx.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                // Liste des workflows
                oCmd.ActiveConnection = oCnx;
                // Sorting by IDWF after LABEL puts workflows that share a label in a fixed order.
                oCmd.CommandText = "SELECT IDWF, LABEL, CTRLAF, VPNAME, STATUS FROM DTSPAYWORKFLOW ORDER BY LABEL ASC, IDWF ASC";
                object oRecordsAffected;
                object oParameters = Type.Missing;
                // Passing Type.Missing sends the command with no parameters.
                oRsRecord = oCmd.Execute(out oRecordsAffected, ref oParameters, -1);
                // An empty table skips the loop, and the method returns an empty list.
                while (!oRsRecord.EOF)
                {
                    Workflow oWorkflow = new Workflow();

                    oWorkflow.elmntid = oRsRecord["IDWF"].ToString();
                    // The text columns are trimmed, but IDWF is kept as read.
                    oWorkflow.description = oRsRecord["LABEL"].ToString().Trim();
                    oWorkflow.ctrlaf = oRsRecord["CTRLAF"].ToString().Trim();
                    oWorkflow.product = oRsRecord["VPNAME"].ToString().Trim();
                    oWorkflow.active = (oRsRecord["STATUS"] != 0);

                    oWFList.Add(oWorkflow);
                    oRsRecord.MoveNext();
                }
                oCmd = null;
                oCnx.Close();
                oCnx = null;
            }
            catch (Exception e)
            {
                // The state check is needed because the failure may have happened in Open, before
                // the connection was ever open.
                if (oCnx != null)
                    if (oCnx.State == (int)ObjectStateEnum.adStateOpen)
                    {
                        oCnx.Close();
                    }
                throw e;
            }

            return oWFList;
        }
    }
}

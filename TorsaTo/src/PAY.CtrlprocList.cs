/*
 * Lists the payment control processes visible to the logged-in user as a service operation. It
 * checks the access right, builds a SQL filter on product name from the widget profile, and runs
 * one query. That query returns each process with its tasks and task data packed into a single
 * string, which is then split back into control points. When the request asks for filter lists,
 * workflows and risk transactions are loaded as well. Failures come back in the reply's error
 * field instead of being thrown.
 */
using DevTrends.WCFDataAnnotations;
using Microsoft.CSharp.RuntimeBinder;
using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.IO.Compression;
using System.ServiceModel;
using System.ServiceModel.Activation;
using UMAPILib;
using UmapiEnums = UMAPILib.UmapiEnums;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Methode de liste des processus de restructuration de contrôle
        /// </summary>
        /// <param name="p_oReq">CtrlprocListReq Object</param>
        /// <returns></returns>
        /// <remarks></remarks> 
        [SwaggerWcfTag("DTS - PAYMENT", false)]
        public CtrlprocListRep CtrlprocList(CtrlprocListReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("CtrlprocList method has been called");
            }

            // The reply is built with an empty error and an empty list first, so the permission
            // return and the catch path still hand back a complete object.
            CtrlprocListRep oRep = new CtrlprocListRep
            {
                error = new Erreur(),
                ctrlprocs = new List<Ctrlproc>()
            };

            //Connection au database
            ADODB.Connection oConn = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();
            object missing = Type.Missing;

            try
            {
                // The right is checked before any connection is opened; on refusal the error
                // number is the right's own code.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_CTRLPROC_ACCESS_))
                {
                    oRep.error.number = _RIGHT_CTRLPROC_ACCESS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oRep;
                }

                // If the workgroup or the PAYCTRLPROC widget key is absent, the lookup throws and
                // the catch reports error 38.
                oRep.widgetprofile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile;

                string PROFILE_CODE = "PROFILE_CODE";
                string VP_NAME = "VPNAME";
                string strQueryWhere = "";
                // SELFWORKING excludes every product name mapped to any of the user's profiles.
                // For example, profiles A and O'B give N'A',N'O''B'. With no profiles, N'' is used
                // so the IN list is never empty, which would be invalid SQL.
                if (oRep.widgetprofile == "SELFWORKING")
                {
                    UMAPIProfiles oProfiles = (UMAPIProfiles)m_oLoggedUser.Profiles;
                    int iProfileCount = oProfiles.Count;
                    string strProfiles = "";
                    for (int i = 0; i < iProfileCount; i++)
                    {
                        if (i != 0)
                        {
                            strProfiles += ",";
                        }
                        strProfiles += "N'" + (((UMAPIProfile)oProfiles[i]).Code ?? "").Replace("'", "''") + "'";
                    }
                    strQueryWhere = string.Format(" NOT IN (SELECT {0} FROM UM_PROFILES_ORIGIN WHERE {1} IN ({2})) ", VP_NAME, PROFILE_CODE, (iProfileCount == 0 ? "N''" : strProfiles));
                }
                else
                {
                    // In every other case, only processes whose VPNAME equals the profile string
                    // are kept, with quotes doubled.
                    strQueryWhere = " IN ('" + (oRep.widgetprofile ?? "").Replace("'", "''") + "') ";
                }

                // This subquery gives one string per process: tasks in TASKPOS order joined by µ,
                // each written as type~id~data. The data part is name¤value pairs joined by #, or
                // the _NULL_ marker when the task has none. Oracle uses LISTAGG; the other branch
                // uses FOR XML PATH, with STUFF removing the leading separator.
                string strSQLTaskData = "";
                if (m_oLoggedUser.IsOracleConnection())
                {
                    strSQLTaskData = string.Format("(SELECT LISTAGG(TO_NCHAR(TASKTYPE) || N'~' || TO_NCHAR(IDTASK) || N'~' || CASE WHEN NOT EXISTS (SELECT 1 FROM DTSPAYPROC_TASK_DATA D WHERE D.IDTASK = T.IDTASK) THEN '{0}' ELSE (SELECT LISTAGG(DATANAME || N'¤' || TVARCHAR, N'#') FROM DTSPAYPROC_TASK_DATA D WHERE D.IDTASK = T.IDTASK ) END, N'µ') WITHIN GROUP (ORDER BY TASKPOS ASC) FROM DTSPAYPROC_TASK T WHERE T.IDPROC = PP.IDPROC)", _NULL_);
                }
                else
                {
                    strSQLTaskData = string.Format("(SELECT STUFF((SELECT N'µ' + CAST(TASKTYPE AS NVARCHAR(5)) + N'~' + CAST(IDTASK AS NVARCHAR(16)) + N'~' + CASE WHEN NOT EXISTS (SELECT 1 FROM DTSPAYPROC_TASK_DATA D WHERE D.IDTASK = T.IDTASK) THEN N'{0}' ELSE (SELECT STUFF((SELECT N'#' + DATANAME + N'¤' + TVARCHAR FROM DTSPAYPROC_TASK_DATA D WHERE D.IDTASK = T.IDTASK FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 1, '')) END FROM DTSPAYPROC_TASK T WHERE T.IDPROC = PP.IDPROC ORDER BY TASKPOS ASC FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 1, ''))", _NULL_);
                }

                oConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;
                // NBFILES counts bank files reached through the execution history whose status is
                // outside the listed set. The join keeps only processes that have a workflow row,
                // and a process appears once per such row.
                oCmd.CommandText = string.Format("SELECT PP.IDPROC, PP.LABEL, PP.STATUS, PP.VPNAME, PP.CONTINUEAFTERTKERR, WP.IDWF, (SELECT COUNT(*) FROM DTSAFBANKFILE B, DTSAFPROC_EXEC_HST H WHERE H.IDPROC = PP.IDPROC AND B.FILE_ID = H.FILE_ID AND B.STATUS NOT IN (13,14,15,16,17,21,104,105,106)) AS NBFILES, {0} AS POINTS FROM DTSPAYPROC PP, DTSPAYWORKFLOWPROC WP WHERE WP.IDPROC = PP.IDPROC AND PP.VPNAME {1}", strSQLTaskData, strQueryWhere);
                object oParams = Type.Missing;
                oRs = oCmd.Execute(out missing, ref oParams, -1);

                while (!oRs.EOF)
                {
                    Ctrlproc oCtrlproc = new Ctrlproc
                    {
                        elmntid = oRs["IDPROC"].ToString(),
                        description = oRs["LABEL"].Trim(),
                        active = (oRs["STATUS"] != 0),
                        product = oRs["VPNAME"].Trim(),
                        continueafter = oRs["CONTINUEAFTERTKERR"].ToString(),
                        workflow = oRs["IDWF"].ToString(),
                        nbfiles = oRs["NBFILES"].ToString(),
                        ctrlpoints = new List<Ctrlpoint>()
                    };

                    // POINTS is null when the process has no tasks, and the process is then kept
                    // with an empty control point list.
                    if (!DBNull.Value.Equals(oRs["POINTS"]))
                    {
                        String[] arrlstType = ((String)(oRs["POINTS"])).Split(new char[] { 'µ' });
                        foreach (string strType in arrlstType)
                        {
                            // For example, "3~42~A¤1#B¤2" gives type 3, idtask 42 and data A=1 and
                            // B=2. Only the third field is compared with the marker.
                            string[] arrType = strType.Split(new char[] { '~' });
                            Ctrlpoint oCtrlpoint = new Ctrlpoint
                            {
                                type = arrType[0].Trim(),
                                idtask = arrType[1].Trim(),
                                data = new List<Ctrlpointdata>()
                            };
                            if (arrType[2] != _NULL_)
                            {
                                string[] arrData = arrType[2].Split(new char[] { '#' });
                                for (int i = 0; i < arrData.Length; i++)
                                {
                                    string[] arrValues = arrData[i].Split(new char[] { '¤' });
                                    Ctrlpointdata oLookupData = new Ctrlpointdata
                                    {
                                        name = arrValues[0].Trim()
                                    };

                                    // Remplacer RISKTRANSID par RISKTRANSID{i}, pour éviter l'affichage de la liste de valeurs dans l'éditeurs des paramètres (attribut Dictionary) 
                                    if (oLookupData.name == "RISKTRANSID")
                                    {
                                        // The suffix is the entry's index among all of this task's
                                        // data, not a count of RISKTRANSID entries. So RISKTRANSID
                                        // in second place becomes RISKTRANSID1.
                                        oLookupData.name = oLookupData.name + i.ToString();
                                    }
                                    oLookupData.value = arrValues[1].Trim();                                   
                                    oCtrlpoint.data.Add(oLookupData);
                                }
                            }
                            oCtrlproc.ctrlpoints.Add(oCtrlpoint);
                        }
                    }

                    oRep.ctrlprocs.Add(oCtrlproc);
                    // Without advancing the recordset, EOF is never reached and the loop never
                    // ends.
                    oRs.MoveNext();
                }

                // Filter lists are loaded only on request. They reuse the widget profile and the
                // init catalog, and GetList fills the list created just before it.
                if (p_oReq.bGetFiltersList)
                {
                    // Charger les workflows disponibles 
                    oRep.workflows = m_WorkflowList();

                    // Charger les transactions disponibles 
                    SELLATOR.RISKTRANS objRiskTrans = new SELLATOR.RISKTRANS(m_objNavXmlWidget, oRep.widgetprofile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].InitCatalog, m_oLoggedUser);
                    oRep.risktranslist = new List<SELLATOR.RISKTRANS.Risktrans>();
                    objRiskTrans.GetList(ref oRep.risktranslist);
                }

                // On success the connection is closed here and set to null, so the finally block
                // skips it.
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception oException)
            {
                // Any exception is reported as error 38 with its message. Processes added before
                // the failure stay in the reply.
                oRep.error.number = 38;
                oRep.error.description = oException.Message;
                if (Debug)
                {
                    Console.WriteLine("CtrlprocList error : HResult = [" + oException.HResult.ToString() + "] ,Message = [" + oException.Message + "], StackTrace = [" + oException.StackTrace + "]");
                }
            }
            finally
            {
                // This block closes a connection that an exception left open, whether it failed
                // during the query or while reading rows.
                if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oConn.Close();
                }
            }
            return oRep;
        }
    }
}

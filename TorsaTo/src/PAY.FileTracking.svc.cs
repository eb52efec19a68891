/*
 * Builds the tracking history of one payment file for a service call: after a permission check, it
 * reads the file's current status and its status history, and expands the first status "18" entry
 * with the file's processing tasks and, for failed tasks, counts of transaction anomalies.
 * Transaction modification entries are then merged into the list by date. All queries share one
 * ADODB connection opened from the logged user's connection, and each is built by
 * m_CreateTextCommand with positional parameters. Exceptions are turned into the response's error
 * field, and the connection is closed in the finally block.
 */
using System;

using System.ServiceModel.Activation;

using System.Globalization;
using ADODB;
 

namespace TorsaTo
{

    public partial class PAY : IPAY
    {
 

        /***************** DTSPAY.PayFileTracking implementation ********************/
        [SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - PAYMENT")]
        public PayFileTrackingRep PayFileTracking(PayFileTrackingReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("PayFileTracking method has been called");
            ADODB.Connection objConn = new ADODB.Connection();
            ADODB.Command objCommand = new ADODB.Command();
            ADODB.Recordset objRecordset = new ADODB.Recordset();
            // Passed as the out argument of every Execute call below, which fills it with the
            // affected-record count.
            object rows = System.Type.Missing;

            // The list and error object are created before the try so the caller gets non-null
            // members even on denial or failure.
            PayFileTrackingRep l_oResponse = new PayFileTrackingRep()
            {
                statuslist = new System.Collections.Generic.List<PayFileTrackingStatus>(),
                error = new Erreur()
            };

     

            try
            {
                // The right is checked before any connection is opened; on denial the right's own
                // code becomes the error number and the status list stays empty.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_FILETRACKING_LIST_))
                {
                    l_oResponse.error.number = _RIGHT_MON_FILETRACKING_LIST_;
                    l_oResponse.error.description = _PERMISSION_ERROR_MSG_;
                    return l_oResponse;
                }

                // The same culture formats every date with "G" here and parses them back in the
                // final merge step, so both steps must keep using it.
                CultureInfo l_culture = m_oLoggedUser.GetUserLanguageCulture();

                objConn.Open(m_oLoggedUser.ActiveConnection);
                objCommand.ActiveConnection = objConn;


                // portal security check
                m_CheckOrigin(m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYMON"].Profile, objConn, p_oDataReq.origin);

                // The ?? guards against a null result, since m_CreateTextCommand reads each
                // value's Length.
                string l_strFileId = System.Convert.ToString(p_oDataReq.fileid) ?? "";
                string l_strOrigin = System.Convert.ToString(p_oDataReq.origin) ?? "";

                // Header
                objCommand = m_CreateTextCommand(objConn, "SELECT STATUS, STATUS_DATE FROM DTSAFBANKFILE WHERE FILE_ID = ? AND VPNAME = ?", l_strFileId, l_strOrigin);

                // The first entry is the file's current status, matched on both file id and
                // origin; if no row matches, the list stays empty and nothing after this adds
                // entries.
                objRecordset = objCommand.Execute(out rows);
                if (!objRecordset.EOF)
                {
                    l_oResponse.statuslist.Add(new PayFileTrackingStatus
                    {
                        status = objRecordset["STATUS"].ToString(),
                        statusdate = ((System.DateTime)objRecordset["STATUS_DATE"]).ToString("G", l_culture)
                    });

                    // History is matched on file id only and read newest first, so appending it
                    // after the current status keeps the list in descending date order.
                    ADODB.Command objKeepCommand = m_CreateTextCommand(objConn, "SELECT STATUS, STATUS_DATE FROM DTSAFBANKFILE_STATUS WHERE FILE_ID = ? ORDER BY STATUS_DATE DESC", l_strFileId);
                    ADODB.Recordset objKeepRecordset = new ADODB.Recordset();
                    objKeepRecordset = objKeepCommand.Execute(out rows);
                    while (!objKeepRecordset.EOF)
                    {
                        l_oResponse.statuslist.Add(new PayFileTrackingStatus
                        {
                            status = objKeepRecordset["STATUS"].ToString(),
                            statusdate = ((System.DateTime)objKeepRecordset["STATUS_DATE"]).ToString("G", l_culture)
                        });
                        objKeepRecordset.MoveNext();
                    }
                    objKeepRecordset.Close();
                    objKeepRecordset = null;
                }
                objRecordset.Close();
                objRecordset = null;


                // Only the first status "18" entry is expanded, because the break after its tasks
                // ends this loop; i is not adjusted for the inserts for the same reason.
                for (int i = 0; i < l_oResponse.statuslist.Count; i++)
                {
                    if (l_oResponse.statuslist[i].status == "18")
                    {
                        // Detailed list of all status changes by file
                        objCommand = m_CreateTextCommand(objConn, "SELECT IDTASK, TASKTYPE, STATUS, DATE_BEGIN, DATE_END FROM DTSAFPROC_EXEC_HST WHERE FILE_ID = ? ORDER BY CASE WHEN DATE_END IS NULL THEN DATE_BEGIN ELSE DATE_END END ASC", l_strFileId);

                        // Tasks come oldest first and each is inserted at index i, pushing earlier
                        // ones down; with tasks t1 then t2 the list becomes [..., t2, t1, 18],
                        // keeping newest-first order above the "18" entry.
                        objRecordset = objCommand.Execute(out rows);
                        while (!objRecordset.EOF)
                        {
                            PayFileTrackingStatus PFTStatus;
                            // The date falls back from DATE_END to DATE_BEGIN to the entry
                            // currently at index i, which is the "18" entry for the first task and
                            // the previously inserted task after that.
                            PFTStatus = new PayFileTrackingStatus
                            {
                                status = "ANO" + objRecordset["STATUS"],
                                statusdate = !System.DBNull.Value.Equals(objRecordset["DATE_END"]) ?
                                                ((System.DateTime)objRecordset["DATE_END"]).ToString("G", l_culture) :
                                             !System.DBNull.Value.Equals(objRecordset["DATE_BEGIN"]) ?
                                                ((System.DateTime)objRecordset["DATE_BEGIN"]).ToString("G", l_culture) :
                                                l_oResponse.statuslist[i].statusdate,

                                infos = objRecordset["TASKTYPE"].ToString(),
                                anolist = new System.Collections.Generic.List<PayFileTrackingStatusTaskAno>()


                            };
                            // Only tasks whose status gives "ANO2" get anomaly counts; other task
                            // entries keep an empty anolist.
                            if (PFTStatus.status == "ANO2")
                            {
                                // Anomalies of the file's transactions
                                ADODB.Command objKeepCommand = m_CreateTextCommand(objConn, "SELECT AFANODESC FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND AFANOID = 1 ORDER BY AFANODESC ASC", l_strFileId);
                                ADODB.Recordset objKeepRecordset = new ADODB.Recordset();
                                objKeepRecordset = objKeepCommand.Execute(out rows);

                                System.Collections.Generic.List<string> AnoTasksFilter = new System.Collections.Generic.List<string>();

                                // TASKTYPE picks the anomaly codes that count for this task; any
                                // other type leaves the filter empty, so the query still runs but
                                // no anomaly is counted.
                                switch (PFTStatus.infos)
                                {
                                    case "1":
                                        AnoTasksFilter.Add("100");
                                        AnoTasksFilter.Add("101");
                                        AnoTasksFilter.Add("102");
                                        AnoTasksFilter.Add("103");
                                        break;

                                    case "2":
                                        AnoTasksFilter.Add("200");
                                        AnoTasksFilter.Add("201");
                                        AnoTasksFilter.Add("202");
                                        break;

                                    case "3":
                                        AnoTasksFilter.Add("300");
                                        break;

                                    case "4":
                                        AnoTasksFilter.Add("400");
                                        break;

                                    case "5":
                                        AnoTasksFilter.Add("500");
                                        break;

                                    case "6":
                                        AnoTasksFilter.Add("600");
                                        AnoTasksFilter.Add("601");
                                        AnoTasksFilter.Add("602");
                                        AnoTasksFilter.Add("603");
                                        AnoTasksFilter.Add("604");
                                        break;

                                    case "1001":
                                        AnoTasksFilter.Add("1001");
                                        break;
                                }

                                while (!objKeepRecordset.EOF)
                                {

                                    if (!System.DBNull.Value.Equals(objKeepRecordset["AFANODESC"]))
                                    {
                                        // AFANODESC holds semicolon-separated codes, trimmed only
                                        // at its ends; for task type "1", rows "100;102" and "100"
                                        // give 100 with nbtrans 2 and 102 with nbtrans 1.
                                        string[] AAnoToCount = ((string)objKeepRecordset["AFANODESC"]).Trim().Split(';');
                                        for (int n = 0; n < AAnoToCount.Length; n++)
                                        {
                                            if (AnoTasksFilter.IndexOf(AAnoToCount[n]) != -1)
                                            {
                                                bool found = false;
                                                // A linear search keeps a single entry per code, so
                                                // a code repeated in the same row or across rows
                                                // increments that entry's count.
                                                for (int m = 0; m < PFTStatus.anolist.Count; m++)
                                                {
                                                    if (PFTStatus.anolist[m].anomaly == AAnoToCount[n])
                                                    {
                                                        ++PFTStatus.anolist[m].nbtrans;
                                                        found = true;
                                                        break;
                                                    }
                                                }
                                                if (!found)
                                                {
                                                    PayFileTrackingStatusTaskAno l_PFTSTAno = new PayFileTrackingStatusTaskAno();
                                                    l_PFTSTAno.anomaly = AAnoToCount[n];
                                                    l_PFTSTAno.nbtrans = 1;
                                                    // New codes are added in the order first seen, which
                                                    // follows the query's ascending AFANODESC order.
                                                    PFTStatus.anolist.Add(l_PFTSTAno);
                                                }
                                            }
                                        }
                                    }
                                    objKeepRecordset.MoveNext();
                                }
                                objKeepRecordset.Close();
                                objKeepRecordset = null;

                            }
                            // Inserting at i places the task above the entries already in the list
                            // from index i on, as traced before the read loop.
                            l_oResponse.statuslist.Insert(i, PFTStatus);
                            objRecordset.MoveNext();
                        }
                        objRecordset.Close();
                        objRecordset = null;
                        break;
                    }
                }

                //Get transaction list
                objCommand = m_CreateTextCommand(objConn, "SELECT C.CTL_REF_TRANS, M.MODIFDATE FROM DTSAFBANKFILECP_MODIF M, DTSAFBANKFILECP C WHERE C.FILE_ID = M.FILE_ID AND C.POSITION = M.POSITION AND C.HPNUM = M.HPNUM AND C.FILE_ID = ? ORDER BY M.MODIFDATE DESC", l_strFileId);

                // Each modified transaction becomes a "1000" entry whose infos is its control
                // reference, or an empty string when that column is null.
                objRecordset = objCommand.Execute(out rows);
                while (!objRecordset.EOF)
                {
                    PayFileTrackingStatus PFTStatus = new PayFileTrackingStatus();
                    PFTStatus.status = "1000";
                    PFTStatus.statusdate = ((System.DateTime)objRecordset["MODIFDATE"]).ToString("G", l_culture);
                    PFTStatus.infos = (System.DBNull.Value.Equals(objRecordset["CTL_REF_TRANS"]) ? "" : objRecordset["CTL_REF_TRANS"]);

                    // Sorting to report where it belongs....
                    for (int i = 0; i < l_oResponse.statuslist.Count; i++)
                    {
                        // Existing dates are parsed back from their "G" strings; the entry goes
                        // before the first one older than the modification, e.g. with 10:00 and
                        // 09:00 a 09:30 change lands at index 1, while a change no later than
                        // every entry is never inserted.
                        if (((System.DateTime)objRecordset["MODIFDATE"]) > System.DateTime.ParseExact(l_oResponse.statuslist[i].statusdate, "G", l_culture))
                        {
                            l_oResponse.statuslist.Insert(i, PFTStatus);
                            break;
                        }
                    }
                    objRecordset.MoveNext();
                }

            }
            catch (Exception e)
            {
                // The exception's HResult becomes the error number, so callers see failures only
                // through the response's error fields.
                l_oResponse.error.number = e.HResult;
                l_oResponse.error.description = e.Message;
                if (Debug) Console.WriteLine("PayFileTracking error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            finally
            {
                // Closing only an open connection covers the permission return and failures before
                // Open, where nothing was opened.
                if ((objConn != null) && (objConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)) objConn.Close();
            }


            return l_oResponse;
        }

        /// <summary>
        /// Builds a text command on the given connection whose values bind, in order, to the ?
        /// placeholders as wide-string input parameters.
        /// </summary>
        private static ADODB.Command m_CreateTextCommand(ADODB.Connection p_oConn, string p_strSql, params string[] p_aValues)
        {
            ADODB.Command l_oCommand = new ADODB.Command();
            l_oCommand.ActiveConnection = p_oConn;
            l_oCommand.CommandText = p_strSql;
            l_oCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;
            foreach (string l_strValue in p_aValues)
            {
                // The size is at least 1 so an empty value still gets a positive parameter size; a
                // null value would throw here when its Length is read.
                l_oCommand.Parameters.Append(l_oCommand.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, l_strValue.Length), l_strValue));
            }
            return l_oCommand;
        }

    }
}

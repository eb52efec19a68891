/*
 * Exposes REST operations over payment-security jobs stored in DTSAFJOB: listing them, returning
 * the request flow sent for a job, returning the response flow for its provider, deleting jobs,
 * and resending a job that failed. Every operation first checks a right of m_oLoggedUser and, if
 * it is missing, returns that right's number with the permission message. Otherwise, failures
 * become an error number and message in the response instead of being thrown. The database kind
 * comes either from the user's connection or from the ADO "DBMS Name" property. It sets the
 * DsnFiType handed to HISTORY or CTRLPAY and decides whether the SQL Server NOLOCK hint is added.
 * m_CheckOrigin uses the fragment built by m_OriginRights to confirm that an origin is visible to
 * the user.
 */
using System;
using DevTrends.WCFDataAnnotations;
using System.ServiceModel.Activation;
using System.Reflection;
using System.ComponentModel.DataAnnotations;
using UMAPILib;
using System.Web.Script.Serialization;
using System.Runtime.InteropServices;
using System.Web.Configuration;
using System.Web;
using System.IO;
using System.Linq;
using ZALDALIN;

using ADODB;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Méthode API REST - Lister les jobs d'envoi des flux aux partenaires.
        /// </summary>
        /// <example>http://localhost:4919/DTSAPIV610/DTSPAY/PaySecJobList</example>
        /// <example>{"sortedColumn":"status","sortOrder":"desc","pageSize":10,"currentPage":1,"filter":{"idjob":"idjob","statusjob":9,"periodjob":90,"ctrlmodel":"ctrlmodel","provider":"provider"}}</example>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - PAYMENT")]
        public PaySecJobListRep PaySecJobList(PaySecJobListReq p_oDataReq)
        {
            if (Debug == true) Console.WriteLine("PaySecJobList method has been called");

            HISTORY oPayHistory;
            PaySecJobListParams oParams;
            PaySecJobListRep oReturn = new PaySecJobListRep();

            // The error object is created before any check, so every return path carries one,
            // including the permission refusal.
            oReturn.error = new Erreur();

            try
            {
                // On refusal, the error number reported is the right's own constant, so callers
                // can tell which right was missing.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_LIST_CHECKJOB_))
                {
                    oReturn.error.number = _RIGHT_MON_LIST_CHECKJOB_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                oPayHistory = new HISTORY();

                // DsnFiType tells HISTORY the database kind: 2 for Oracle, 1 otherwise. The other
                // methods derive the same code from the DBMS name.
                if (m_oLoggedUser.IsOracleConnection())
                    oPayHistory.DsnFiType = 2;
                else
                    oPayHistory.DsnFiType = 1;

                // HISTORY receives the user's connection string rather than an open connection.
                oPayHistory.DsnFi = m_oLoggedUser.ActiveConnection;

                oParams = new PaySecJobListParams();

                // The client-facing column name "status" is mapped to the JOBSTATUS column. Every
                // other value is passed through unchanged: "status" becomes JOBSTATUS, while
                // "provider" stays "provider".
                oParams.sortedcolumn = p_oDataReq.sortedColumn == "status" ? "JOBSTATUS" : p_oDataReq.sortedColumn;
                oParams.sortorder = p_oDataReq.sortOrder;
                oParams.pagesize = p_oDataReq.pageSize;
                oParams.currentpage = p_oDataReq.currentPage;
                // An empty filter object is always supplied, so a request without a filter reaches
                // HISTORY with default filter fields rather than null.
                oParams.filter = new ZALDALIN.PaySecJobListFilter();
                if (p_oDataReq.filter != null)
                {
                    oParams.filter.idjob = p_oDataReq.filter.idjob;
                    oParams.filter.statusjob = p_oDataReq.filter.statusjob;
                    oParams.filter.periodjob = p_oDataReq.filter.periodjob;
                    oParams.filter.ctrlmodel = p_oDataReq.filter.ctrlmodel;
                    oParams.filter.provider = p_oDataReq.filter.provider;
                }

                // totalRecords is passed by reference for PaySecJobList to fill alongside the
                // returned list.
                oReturn.paysecjoblist = oPayHistory.PaySecJobList(oParams, ref oReturn.totalRecords);
            }
            catch (Exception err)
            {
                // Any failure, including one raised inside HISTORY, is reported as error 15 with
                // the exception message.
                oReturn.error.number = 15;
                oReturn.error.description = err.Message;

                if (Debug == true) Console.WriteLine("PaySecJobList error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
            }

            return oReturn;
        }

        /// <summary>
        /// Méthode API REST - Récupérer les flux de requêtes envoyés aux partenaires par DTS Link.
        /// </summary>
        /// <example>http://localhost:4919/DTSAPIV610/DTSPAY/PaySecJsonFlowRequest</example>
        /// <example>{"paysecidjob":"TRUSTPAIR_SENDPAYBATCH_20220420_161413_0001_AB4BF3"}</example>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - PAYMENT")]
        public PaySecJsonFlowRequestRep PaySecJsonFlowRequest(PaySecJsonFlowRequestReq p_oDataReq)
        {
            if (Debug == true) Console.WriteLine("PaySecJsonFlowRequest method has been called");

            ADODB.Connection oSqlConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRecordSet = new ADODB.Recordset();
            // oNbRecords receives the records-affected output of each Execute. Its value is not
            // read afterwards.
            object oNbRecords = Type.Missing;
            PaySecJsonFlowRequestRep oReturn = new PaySecJsonFlowRequestRep();
            oReturn.error = new Erreur();

            // Stays empty unless the database is SQL Server, because the NOLOCK table hint is SQL
            // Server syntax.
            string szQueryLockNoLock = "";

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_DOWNLOADREQ_CHECKJOB_))
                {
                    oReturn.error.number = _RIGHT_MON_DOWNLOADREQ_CHECKJOB_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                oSqlConnection.Open(m_oLoggedUser.ActiveConnection);

                // The "DBMS Name" property is matched case-insensitively against "Microsoft". A
                // match means SQL Server, where WITH (NOLOCK) reads without taking shared locks
                // and may return uncommitted rows.
                if (oSqlConnection.Properties["DBMS Name"].Value.StartsWith("Microsoft", true, null))
                {
                    szQueryLockNoLock = "WITH (NOLOCK)";
                }

                oCommand.ActiveConnection = oSqlConnection;

                // Récupérer le flux json envoyé par DTS Link à Trustpair.
                string szQuery = "";
                // The job id is bound through the ? placeholder as a 50-character adChar parameter
                // rather than being concatenated into the SQL.
                szQuery = "SELECT REQUEST FROM DTSAFJOB " + szQueryLockNoLock + "  WHERE DTSAFJOB.IDJOB = ?";
                oCommand.CommandText = szQuery;
                oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.paysecidjob));
                oRecordSet = oCommand.Execute(out oNbRecords, Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                // The parameter is removed after execution so the command holds no leftover
                // parameter.
                oCommand.Parameters.Delete("IDJOB");

                // There are three failure outcomes: no row gives 25, a NULL REQUEST column gives
                // 27, and an empty or whitespace file field gives 26. Only the remaining case
                // fills idjob and jsonflowreq.
                if (!oRecordSet.EOF)
                {
                    if (DBNull.Value.Equals(oRecordSet["REQUEST"]))
                    {
                        oReturn.error.number = 27;
                        oReturn.error.description = "NO REQUEST FOR THIS IDJOB.";
                    }
                    else
                    {
                        JavaScriptSerializer jsSerializer = new JavaScriptSerializer();
                        // The limit is raised to int.MaxValue because the default
                        // JavaScriptSerializer limit of about two million characters would reject
                        // a large stored request.
                        jsSerializer.MaxJsonLength = int.MaxValue;

                        PayRequest payRequest = jsSerializer.Deserialize<PayRequest>((string)oRecordSet["REQUEST"]);

                        if (String.IsNullOrWhiteSpace(payRequest.file))
                        {
                            oReturn.error.number = 26;
                            oReturn.error.description = "NO JSON FLOW FOR THIS IDJOB.";
                        }
                        else
                        {
                            oReturn.idjob = p_oDataReq.paysecidjob;
                            // The file field is returned exactly as stored. PaySecJobRelaunch
                            // reads the same column's file field as Base64 of compressed content.
                            oReturn.jsonflowreq = payRequest.file;
                        }
                    }
                }
                else
                {
                    oReturn.error.number = 25;
                    oReturn.error.description = "IDJOB IS UNKNOWN.";
                }
                oRecordSet.Close();
                oRecordSet = null;
            }
            catch (Exception err)
            {
                // Failures, including a REQUEST value that is not valid JSON, become error 24 with
                // the exception message.
                oReturn.error.number = 24;
                oReturn.error.description = err.Message;

                if (Debug == true) Console.WriteLine("PaySecJsonFlowRequest error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
            }
            finally
            {
                // The connection is closed only if it was opened. On a permission refusal Open was
                // never called, so State is not adStateOpen.
                if (oSqlConnection != null && oSqlConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oSqlConnection.Close();
                }
            }

            return oReturn;
        }

        /// <summary>
        /// Méthode API REST - Récupérer les flux de réponses envoyés par les partenaires avec le PayID associé.
        /// </summary>
        /// <example>http://localhost:4919/DTSAPIV610/DTSPAY/PaySecJsonFlowResponse</example>
        /// <example>{"paysecidjob":"TRUSTPAIR_SENDPAYBATCH_20220420_161413_0001_AB4BF3"}</example>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - PAYMENT")]
        public PaySecJsonFlowResponseRep PaySecJsonFlowResponse(PaySecJsonFlowResponseReq p_oDataReq)
        {
            if (Debug == true) Console.WriteLine("PaySecJsonFlowResponse method has been called");

            ADODB.Connection oSqlConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRecordSet = new ADODB.Recordset();
            object oNbRecords = Type.Missing;
            PaySecJsonFlowResponseRep oReturn = new PaySecJsonFlowResponseRep();
            oReturn.error = new Erreur();

            string szQueryLockNoLock = "";
            // Defaults to 2, the Oracle code used by PaySecJobList, and becomes 1 when the DBMS
            // name marks SQL Server. It is handed to CTRLPAY below.
            short nDsnFiType = 2;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_DOWNLOADREP_CHECKJOB_))
                {
                    oReturn.error.number = _RIGHT_MON_DOWNLOADREP_CHECKJOB_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                oSqlConnection.Open(m_oLoggedUser.ActiveConnection);

                if (oSqlConnection.Properties["DBMS Name"].Value.StartsWith("Microsoft", true, null))
                {
                    nDsnFiType = 1;
                    szQueryLockNoLock = "WITH (NOLOCK)";
                }

                oCommand.ActiveConnection = oSqlConnection;

                // Récupérer le fournisseur.
                string szQuery = "";
                string szProvider = "";
                szQuery = "SELECT PROVIDER FROM DTSAFJOB " + szQueryLockNoLock + "  WHERE DTSAFJOB.IDJOB = ?";
                oCommand.CommandText = szQuery;
                oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.paysecidjob));
                oRecordSet = oCommand.Execute(out oNbRecords, Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                oCommand.Parameters.Delete("IDJOB");

                if (!oRecordSet.EOF)
                {
                    // Trailing spaces are trimmed so they cannot break the equality test on the
                    // provider below.
                    szProvider = oRecordSet["PROVIDER"].TrimEnd();
                }
                else
                {
                    // An unknown job leaves szProvider empty, so no response flow is fetched.
                    oReturn.error.number = 30;
                    oReturn.error.description = "IDJOB IS UNKNOWN.";
                }
                oRecordSet.Close();
                oRecordSet = null;

                // Récupérer le flux des entrées trustpair associées aux PayID fourni par le partenaire.
                string szJsonFlowResponse = "";
                // Only one provider value is handled. For any other provider szJsonFlowResponse
                // stays empty, and the check below reports error 31.
                if(szProvider == "TRUSTPAIR")
                {
                    // CTRLPAY is given the connection string and the database code, not the open
                    // connection used above.
                    CTRLPAY oPayCtrlHub = new CTRLPAY();
                    oPayCtrlHub.DsnFiType = nDsnFiType;
                    oPayCtrlHub.DsnFi = m_oLoggedUser.ActiveConnection;
                    oPayCtrlHub.DebugMode = Debug;
                    szJsonFlowResponse = oPayCtrlHub.ResponseFlowByTrustpair(p_oDataReq.paysecidjob);
                }

                if (String.IsNullOrWhiteSpace(szJsonFlowResponse))
                {
                    oReturn.error.number = 31;
                    oReturn.error.description = "NO JSON FLOW FOR THIS IDJOB.";
                }
                else
                {
                    oReturn.idjob = p_oDataReq.paysecidjob;
                    // The response text is compressed with JsonHelpers.Zip and then Base64-encoded
                    // so binary output fits in a JSON string field. A client reverses this by
                    // decoding Base64, then unzipping.
                    oReturn.jsonflowrep = Convert.ToBase64String(JsonHelpers.Zip(szJsonFlowResponse));
                }
            }
            catch (Exception err)
            {
                // Any failure is reported as error 29 with the exception message.
                oReturn.error.number = 29;
                oReturn.error.description = err.Message;

                if (Debug == true) Console.WriteLine("PaySecJsonFlowResponse error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
            }
            finally
            {
                if (oSqlConnection != null && oSqlConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oSqlConnection.Close();
                }
            }

            return oReturn;
        }

        /// <summary>
        /// Méthode API REST - Supprimer les jobs d'envoi des flux aux partenaires.
        /// </summary>
        /// <example>http://localhost:4919/DTSAPIV610/DTSPAY/PaySecJobDelete</example>
        /// <example>{"payseclistidjob":["TRUSTPAIR_SENDPAYBATCH_20220318_102117_0001_6451A9","TRUSTPAIR_SENDPAYBATCH_20220318_102117_0002_E4ED3E"]}</example>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - PAYMENT")]
        public PaySecJobDeleteRep PaySecJobDelete(PaySecJobDeleteReq p_oDataReq)
        {
            if (Debug == true) Console.WriteLine("PaySecJobDelete method has been called");

            PaySecJobDeleteRep oReturn = new PaySecJobDeleteRep();
            oReturn.error = new Erreur();

            ADODB.Connection oSqlConnection = new ADODB.Connection();
            short nDsnFiType = 2;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_DELETE_CHECKJOB_))
                {
                    oReturn.error.number = _RIGHT_MON_DELETE_CHECKJOB_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                // The connection is opened here only to read the DBMS name. The delete itself goes
                // through CTRLPAY using the connection string.
                oSqlConnection.Open(m_oLoggedUser.ActiveConnection);

                if (oSqlConnection.Properties["DBMS Name"].Value.StartsWith("Microsoft", true, null))
                {
                    nDsnFiType = 1;
                }

                // On supprime le job.
                CTRLPAY oPayCtrlHub = new CTRLPAY();
                oPayCtrlHub.DsnFiType = nDsnFiType;
                oPayCtrlHub.DsnFi = m_oLoggedUser.ActiveConnection;
                oPayCtrlHub.DebugMode = Debug;
                // The ids become one comma-separated list of single-quoted literals with inner
                // quotes doubled, e.g. ["A","B'C"] becomes 'A','B''C'. A null element turns into
                // '' because String.Join treats null as empty. An empty list yields just '', and a
                // null list throws inside Select and is reported as error 20.
                oPayCtrlHub.DeleteAfJob("'" + String.Join("','", p_oDataReq.payseclistidjob.Select(szIdJob => szIdJob?.Replace("'", "''"))) + "'");
            }
            catch (Exception err)
            {
                oReturn.error.number = 20;
                oReturn.error.description = err.Message;

                if (Debug == true) Console.WriteLine("PaySecJobDelete error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
            }
            finally
            {
                if (oSqlConnection != null && oSqlConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oSqlConnection.Close();
                }
            }

            return oReturn;
        }

        /// <summary>
        /// Méthode API REST - Relance d'un job en erreur d'envoi de flux aux partenaires.
        /// </summary>
        /// <example>http://localhost:4919/DTSAPIV610/DTSPAY/PaySecJobRelaunch</example>
        /// <example>{"paysecidjob":"TRUSTPAIR_SENDPAYBATCH_20220421_120023_0001_43DC1D"}</example>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - PAYMENT")]
        public PaySecJobRelaunchRep PaySecJobRelaunch(PaySecJobRelaunchReq p_oDataReq)
        {
            if (Debug == true) Console.WriteLine("PaySecJobRelaunch method has been called");

            PaySecJobRelaunchRep oReturn = new PaySecJobRelaunchRep();
            oReturn.error = new Erreur();
            // idjob is echoed back before any check, so it is set even on refusal or failure.
            oReturn.idjob = p_oDataReq.paysecidjob;

            ADODB.Connection oSqlConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRecordSet = new ADODB.Recordset();
            object oNbRecords = Type.Missing;
            string szQueryLockNoLock = "";
            short nDsnFiType = 2;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_RELAUNCH_CHECKJOB_))
                {
                    oReturn.error.number = _RIGHT_MON_RELAUNCH_CHECKJOB_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                oSqlConnection.Open(m_oLoggedUser.ActiveConnection);

                if (oSqlConnection.Properties["DBMS Name"].Value.StartsWith("Microsoft", true, null))
                {
                    szQueryLockNoLock = "WITH (NOLOCK)";
                    nDsnFiType = 1;
                }

                oCommand.ActiveConnection = oSqlConnection;

                // Récupérer le flux json envoyé par DTS Link à Trustpair.
                string szQuery = "";
                // All needed columns are read in one query. Their values are copied to locals and
                // the recordset is closed before the same command is reused for the UPDATE
                // statements.
                szQuery = "SELECT IDJOB,REQUEST,VPNAME,PROVIDER,JOBSTATUS FROM DTSAFJOB " + szQueryLockNoLock + " WHERE DTSAFJOB.IDJOB = ?";
                oCommand.CommandText = szQuery;
                oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.paysecidjob));
                oRecordSet = oCommand.Execute(out oNbRecords, Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                oCommand.Parameters.Delete("IDJOB");

                if (!oRecordSet.EOF)
                {
                    int nJobStatus = (int)oRecordSet["JOBSTATUS"];
                    string szPartner = oRecordSet["PROVIDER"].TrimEnd(new char[0]);
                    string szVirtualPartner = oRecordSet["VPNAME"].TrimEnd(new char[0]);
                    string szRequest = oRecordSet["REQUEST"];

                    oRecordSet.Close();
                    oRecordSet = null;

                    // Only status 3, the error status according to the message below, may be
                    // relaunched. Any other status returns 64 without touching the job.
                    if (nJobStatus != 3)
                    {
                        oReturn.error.number = 64;
                        oReturn.error.description = "YOU CAN ONLY RELAUNCH JOB THAT IS ON ERROR.";
                    }
                    else
                    {
                        // In this inner block, any failure while rebuilding or resending the flow
                        // is written to the job row instead of reaching the outer catch, so
                        // oReturn.error stays unset in that case.
                        try
                        {
                            CTRLPAY oPaySendToCtrl = new CTRLPAY();
                            JavaScriptSerializer jsSerializer = new JavaScriptSerializer();
                            jsSerializer.MaxJsonLength = int.MaxValue;
                            PayPostTrnToCtrlReq postTrnToCtrl = jsSerializer.Deserialize<PayPostTrnToCtrlReq>(szRequest);
                            // The stored file field is decoded from Base64 and passed to
                            // JsonHelpers.UnzipInFile with the job id and "relaunch". It returns
                            // the path of the file it writes, which is then resent and later
                            // deleted.
                            string szFlowFile = JsonHelpers.UnzipInFile(Convert.FromBase64String(postTrnToCtrl.file), p_oDataReq.paysecidjob, "relaunch", true);
                            // EntityName takes the origin recorded in the stored request. The mode
                            // and token lookups below also use that origin as their key prefix.
                            oPaySendToCtrl.EntityName = postTrnToCtrl.origin;
                            oPaySendToCtrl.DsnFiType = nDsnFiType;
                            oPaySendToCtrl.DsnFi = m_oLoggedUser.ActiveConnection;
                            oPaySendToCtrl.UserName = m_oLoggedUser.Code;
                            oPaySendToCtrl.DebugMode = Debug;

                            if (szPartner == "TRUSTPAIR")
                            {
                                string szMode = "";
                                string szBearerToken = "";

                                // Lookups go from the specific key to the fallback:
                                // origin_workgroup first, then origin_DEFAULT. For origin "ENT1"
                                // and workgroup "WG", the keys tried are "ENT1_WG" then
                                // "ENT1_DEFAULT". If neither exists, the exception lands in the
                                // inner catch and the job is marked in error.
                                if (HashTrustpairMode.ContainsKey(postTrnToCtrl.origin + "_" + m_oLoggedUser.Workgroup))
                                {
                                    szMode = HashTrustpairMode[postTrnToCtrl.origin + "_" + m_oLoggedUser.Workgroup].ToString();
                                }
                                else if (HashTrustpairMode.ContainsKey(postTrnToCtrl.origin + "_DEFAULT"))
                                {
                                    szMode = HashTrustpairMode[postTrnToCtrl.origin + "_DEFAULT"].ToString();
                                }
                                else
                                {
                                    throw new Exception("Mode not found [" + postTrnToCtrl.origin + "_DEFAULT] or [" + postTrnToCtrl.origin + "_" + m_oLoggedUser.Workgroup + "]");
                                }

                                // The bearer token uses the same two-step key order as the mode,
                                // but independently, so mode and token may come from different
                                // levels.
                                if (HashTrustpairBearerToken.ContainsKey(postTrnToCtrl.origin + "_" + m_oLoggedUser.Workgroup))
                                {
                                    szBearerToken = HashTrustpairBearerToken[postTrnToCtrl.origin + "_" + m_oLoggedUser.Workgroup].ToString();
                                }
                                else if (HashTrustpairBearerToken.ContainsKey(postTrnToCtrl.origin + "_DEFAULT"))
                                {
                                    szBearerToken = HashTrustpairBearerToken[postTrnToCtrl.origin + "_DEFAULT"].ToString();
                                }
                                else
                                {
                                    throw new Exception("Bearer Token not found [" + postTrnToCtrl.origin + "_DEFAULT] or [" + postTrnToCtrl.origin + "_" + m_oLoggedUser.Workgroup + "]");
                                }

                                oPaySendToCtrl.PostValidPayByTrustpair(szMode, szBearerToken, szFlowFile, p_oDataReq.paysecidjob);
                            }
                            else
                            {
                                // Any other provider fails the relaunch through the inner catch,
                                // leaving the job at status 3 with this message.
                                throw new Exception("Unknown provider [" + szPartner + "]");
                            }

                            // Reached only after the resend returns without throwing: status moves
                            // to 2 and JOBERROR is cleared. The id is inlined with doubled quotes,
                            // so the command must carry no parameters here, which the earlier
                            // Delete ensures.
                            oCommand.CommandText = "UPDATE DTSAFJOB SET JOBSTATUS = 2, JOBERROR = NULL WHERE IDJOB = '" + p_oDataReq.paysecidjob?.Replace("'", "''") + "'";
                            oCommand.Execute(out oNbRecords, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                            // The unzipped file is removed after a successful resend unless Debug
                            // is on, in which case it stays on disk. When the resend fails, this
                            // line is skipped and the file remains.
                            if(Debug == false && File.Exists(szFlowFile))
                            {
                                File.Delete(szFlowFile);
                            }
                        }
                        catch (Exception err)
                        {
                            // Mise à jour du statut et de l'erreur du job.
                            oCommand.CommandText = "UPDATE DTSAFJOB SET JOBERROR = ?, JOBSTATUS = 3 WHERE IDJOB = '" + p_oDataReq.paysecidjob?.Replace("'", "''") + "'";
                            // JOBERROR is bound as a long-text parameter holding a local timestamp
                            // and the exception message, e.g. "ERROR RELAUNCH [<now>] :Unknown
                            // provider [X]". If this UPDATE itself throws, the outer catch reports
                            // error 21.
                            oCommand.Parameters.Append(oCommand.CreateParameter("JOBERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, int.MaxValue, "ERROR RELAUNCH [" + DateTime.Now.ToString() + "] :" + err.Message));
                            oCommand.Execute(out oNbRecords, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                            // The parameter is removed so the command holds none once the handler
                            // finishes.
                            oCommand.Parameters.Delete("JOBERROR");
                        }
                    }
                }
                else
                {
                    // For an unknown id, the recordset is closed and error 63 is returned.
                    oRecordSet.Close();
                    oRecordSet = null;
                    oReturn.error.number = 63;
                    oReturn.error.description = "IDJOB IS UNKNOWN.";
                }
                // On the normal path the connection is closed and set to null here, so the null
                // check in finally skips it.
                oCommand = null;
                oSqlConnection.Close();
                oSqlConnection = null;
            }
            catch (Exception err)
            {
                // Failures outside the resend block, such as opening the connection or reading the
                // job row, are reported as error 21.
                oReturn.error.number = 21;
                oReturn.error.description = err.Message;

                if (Debug == true) Console.WriteLine("PaySecJobRelaunch error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
            }
            finally
            {
                if (oSqlConnection != null && oSqlConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oSqlConnection.Close();
                }
            }

            return oReturn;
        }

        #region PRIVATE FUNCTION

        /// <summary>
        /// Create filter rule to apply.
        /// </summary>
        /// <param name="p_sWidgetprofile">The context profile from site configuration VBOut.ini - OUT_SECTION - WIDGET_PROFILE / OUT_SECTION - WIDGET_PROFILE_CTRL / OUT_SECTION - WIDGET_PROFILE_ADMIN / OUT_SECTION - WIDGET_PROFILE_ARCHIVE.</param>
        /// <returns></returns>
        public string m_OriginRights(string p_sWidgetprofile)
        {
            string szReturn = "";
            // Returns an SQL fragment meant to follow a VPNAME column. "SELFWORKING" excludes
            // every origin that UM_PROFILES_ORIGIN links to any of the user's profiles.
            if (p_sWidgetprofile == "SELFWORKING")
            {
                string szIn = "";
                int nNbProfile = m_oLoggedUser.Profiles.Count;
                for (int i = 0; i < nNbProfile; i++)
                {
                    if (i != 0) szIn += ",";
                    // Each profile code becomes an N'...' Unicode literal with quotes doubled, so
                    // profiles A and B'C give N'A',N'B''C'.
                    szIn += "N'" + m_oLoggedUser.Profiles[i].Code?.Replace("'", "''") + "'";
                }
                // With no profiles the IN list would be empty, which SQL rejects, so N'' is used
                // instead. The subquery then matches only rows whose PROFILE_CODE is an empty
                // string.
                szReturn = string.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) ", (nNbProfile == 0) ? "N''" : szIn);
            }
            else
                szReturn = " IN ('" + p_sWidgetprofile?.Replace("'", "''") + "') ";
            // For any other profile value X the fragment is " IN ('X') " with quotes doubled. A
            // null profile gives IN ('').
            return szReturn;
        }

        /// <summary>
        /// Check if origin is OK.
        /// </summary>
        /// <param name="p_sWidgetprofile">The context profile from site configuration VBOut.ini - OUT_SECTION - WIDGET_PROFILE / OUT_SECTION - WIDGET_PROFILE_CTRL / OUT_SECTION - WIDGET_PROFILE_ADMIN / OUT_SECTION - WIDGET_PROFILE_ARCHIVE.</param>
        /// <param name="p_oConn">SQL connection.</param>
        /// <param name="p_origin">The origin.</param>
        public void m_CheckOrigin(string p_sWidgetprofile, ADODB.Connection p_oConn, string p_origin)
        {
            // The command runs on the caller's already open connection, and this method neither
            // opens nor closes it.
            ADODB._Command oCommandWS = new ADODB.Command();
            ADODB._Recordset oResultSet = new ADODB.Recordset();

            oCommandWS.ActiveConnection = p_oConn;
            // The origin is inlined as a Unicode literal with doubled quotes and combined with the
            // m_OriginRights fragment. A row comes back only if the origin is a party of type 1000
            // and also passes the user's profile rule.
            oCommandWS.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME = N'{0}' AND VPNAME {1} ", p_origin?.Replace("'", "''"), m_OriginRights(p_sWidgetprofile));
            object oNWRecords = System.Reflection.Missing.Value;
            // Execute option -1 is adOptionUnspecified. Only EOF is examined on the result.
            ADODB._Recordset oRecResult = oCommandWS.Execute(out oNWRecords, System.Reflection.Missing.Value, -1);
            // No matching row throws "Data permission error". Returning normally therefore means
            // the origin passed both conditions.
            if (oRecResult.EOF)
            {
                throw new Exception("Data permission error");
            }
        }

        #endregion
    }
}

/*
 * Exposes the instant-payment and payment-job service operations of PAY over WCF, delegating the
 * bank exchanges to ZALDALIN.BANKAPI and the job data to ZALDALIN classes or direct ADO queries.
 * The methods returning a reply object create its Erreur record first, then fill either the
 * payload or an error number and the exception message. The permission-checked methods put the
 * right's own value in that number when the logged user lacks the right. InitBankApiToken and
 * ManageBankApiOtp return nothing; they answer with a 302 redirect to the website's PAYINSTANT
 * widget and rethrow any failure as an exception carrying a detailed text.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Web;
using System.Web;
using System.Web.Script.Serialization;

using static UMAPILib.UmapiEnums;
using UMAPILib;

using System.Net;
using DevTrends.WCFDataAnnotations;

using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        #region Methode WebService

        /// <summary>
        /// Checks the instant-request right, then passes bank, code, trn and the redirect addon to
        /// SendPayInitRequest and stores its answer unchanged in data. Any exception from the bank
        /// layer becomes error 15 with the exception message.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayPostUnitInstRep PayPostUnitInst(PayPostUnitInstReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("PayPostUnitInst method has been called");
            }

            PayPostUnitInstRep oRep = new PayPostUnitInstRep();
            // The error record exists before the try, so both the permission branch and the catch
            // can write into it without a null check.
            oRep.error = new Erreur();

            try
            {
                // Droit
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)PAY._RIGHT_INSTANT_REQUEST_))
                {
                    oRep.error.number = PAY._RIGHT_INSTANT_REQUEST_;
                    oRep.error.description = PAY._PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                ZALDALIN.BANKAPI oBank = new ZALDALIN.BANKAPI();
                // Debug is copied before the bank call so the bank layer's tracing follows the
                // service setting.
                oBank.Debug = PAY.Debug;

                oRep.data = oBank.SendPayInitRequest(p_oReq.bank, p_oReq.code, p_oReq.trn, p_oReq.redirecturladdon);
            }
            catch (Exception e)
            {
                oRep.error.number = 15;
                oRep.error.description = e.Message;

                if (PAY.Debug)
                {
                    Console.WriteLine("PayPostUnitInst error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return oRep;
        }

        /// <summary>
        /// Uses the same right as PayPostUnitInst; the bank answers with a JSON string that is
        /// deserialized into ValidUnitIns. A bank exception or malformed JSON ends in error 17,
        /// with result not assigned by this method.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayValidUnitInstRep PayValidUnitInst(PayValidUnitInstReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("PayValidUnitInst method has been called");
            }

            PayValidUnitInstRep oRep = new PayValidUnitInstRep();
            oRep.error = new Erreur();

            try
            {
                // Droit
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)PAY._RIGHT_INSTANT_REQUEST_))
                {
                    oRep.error.number = PAY._RIGHT_INSTANT_REQUEST_;
                    oRep.error.description = PAY._PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                ZALDALIN.BANKAPI oBank = new ZALDALIN.BANKAPI();
                oBank.Debug = PAY.Debug;

                string strRet = oBank.SendPayValidRequest(p_oReq.bank, p_oReq.auth, p_oReq.trn);

                // This serializer keeps its default MaxJsonLength, unlike CheckTrnRef and
                // PayJsonFlowOri which raise it to Int32.MaxValue; an answer over that limit
                // throws and lands in the catch.
                JavaScriptSerializer jsonSerializer = new JavaScriptSerializer();

                oRep.result = jsonSerializer.Deserialize<ValidUnitIns>(strRet);
            }
            catch (Exception e)
            {
                oRep.error.number = 17;
                oRep.error.description = e.Message;

                if (PAY.Debug)
                {
                    Console.WriteLine("PayValidUnitInst error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return oRep;
        }

        /// <summary>
        /// Performs no right check. The bank list arrives as a JSON array and is deserialized into
        /// List&lt;BankApi&gt;; on failure the reply carries error 16.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public BankApiRep BankApiList()
        {
            if (Debug)
            {
                Console.WriteLine("BankApiList method has been called");
            }

            BankApiRep oRep = new BankApiRep();
            oRep.error = new Erreur();

            try
            {
                JavaScriptSerializer jsonSerializer = new JavaScriptSerializer();

                ZALDALIN.BANKAPI oBank = new ZALDALIN.BANKAPI();
                string strRet = oBank.GetListBank();
                oBank.Debug = PAY.Debug;

                oRep.bankapilist = jsonSerializer.Deserialize<List<BankApi>>(strRet);
            }
            catch (Exception e)
            {
                oRep.error.number = 16;
                oRep.error.description = e.Message;

                if (PAY.Debug)
                {
                    Console.WriteLine("BankApiList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return oRep;
        }

        /// <summary>
        /// Answers the HTTP call with a 302 redirect into the PAYINSTANT widget. The bank name
        /// comparison is ordinal and case-sensitive, so only "bbvaes" and "natixis" match; any
        /// other value, "BBVAES" included, sets neither status nor Location.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public void InitBankApiToken(string bank)
        {
            if (Debug)
            {
                Console.WriteLine("InitBankApiToken method has been called");
            }

            string strMsgErreur = "";

            try
            {
                // Get returns null when redirecturladdon is absent, and string.Compare of null
                // with "YES" is nonzero, so a missing value is handled exactly like any value
                // other than "YES".
                string strShowHome = HttpUtility.ParseQueryString(WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query).Get("redirecturladdon");

                if (string.Compare(bank, "bbvaes") == 0)
                {
                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
                    // Example: query "?redirecturladdon=YES" gives host +
                    // "/WIDGETS/PAYINSTANT/#/?data=<fixed
                    // value>&redirecturladdon=YES&bank=BBVAES", because Substring(1) drops the
                    // leading "?" before the query is appended after the fixed data parameter;
                    // without YES the raw query is used as it stands.
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("Location",
                                    m_strWebsitehost + "/WIDGETS/PAYINSTANT/#/" +
                                    (string.Compare(strShowHome, "YES") != 0 ? WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query :
                                      "?data=eyJ1cmxnb2JhY2siOiIvU0NEVFMvaW5kZXguaHRtbCNwYXltZW50In0%3D&" + WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query.Substring(1)) + "&bank=BBVAES");
                }
                else if (string.Compare(bank, "natixis") == 0)
                {
                    ZALDALIN.BANKAPI oBank = new ZALDALIN.BANKAPI();
                    // The contract string comes from the bank layer before any header is written,
                    // and is URL-encoded because it is appended as a query value.
                    string strContract = oBank.InitBankApiToken("NATIXIS");

                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
                    // Unlike the BBVAES branch, the YES case here replaces the incoming query with
                    // the fixed data parameter alone instead of prefixing it, then code and bank
                    // are appended.
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("Location",
                                    m_strWebsitehost + "/WIDGETS/PAYINSTANT/#/" +
                       (string.Compare(strShowHome, "YES") != 0 ? WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query :
                         "?data=eyJ1cmxnb2JhY2siOiIvU0NEVFMvaW5kZXguaHRtbCNwYXltZW50In0%3D") + "&code=" + HttpUtility.UrlEncode(strContract) + "&bank=NATIXIS");
                }
            }
            catch (Exception e)
            {
                // The text gathers HResult, message and stack trace; rethrowing it as a plain
                // Exception makes WCF report a fault instead of a redirect, and the original
                // exception type is not kept.
                strMsgErreur = "InitBankApiToken error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(strMsgErreur);
                }

                throw new System.Exception(strMsgErreur);
            }
        }

        /// <summary>
        /// Handles the return from the bank. For bbvaes the query decides the target: a data value
        /// goes through GetOtpInfo, otherwise a result value sends the caller back to the widget
        /// with the query, otherwise to the bare widget. For natixis the bare widget is always
        /// chosen, and other bank names produce no redirect.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public void ManageBankApiOtp(string bank)
        {
            if (Debug)
            {
                Console.WriteLine("ManageBankApiOtp method has been called");
            }

            string strMsgErreur = "";

            try
            {
                string strShowHome = HttpUtility.ParseQueryString(WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query).Get("redirecturladdon");

                if (string.Compare(bank, "bbvaes") == 0)
                {
                    string strData = HttpUtility.ParseQueryString(WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query).Get("data");
                    // Both values are read, but data is tested first, so it wins when both are
                    // present.
                    string strResult = HttpUtility.ParseQueryString(WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query).Get("result");

                    if (!string.IsNullOrWhiteSpace(strData))
                    {
                        ZALDALIN.BANKAPI oBank = new ZALDALIN.BANKAPI();
                        ZALDALIN.REQUESTDATA oHeader = new ZALDALIN.REQUESTDATA();
                        object oHeaderRef = oHeader;
                        string strLocationUrl = "";

                        oBank.Debug = PAY.Debug;
                        // strLocationUrl starts empty and is filled by GetOtpInfo, which also
                        // receives the addon flag; the redirect goes to whatever URL it returns.
                        oBank.GetOtpInfo("BBVAES", strData, ref strLocationUrl, ref oHeaderRef, strShowHome);

                        WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
                        // The header value read from REQUESTDATA is sent back prefixed with "jwt "
                        // in the Authorization response header.
                        WebOperationContext.Current.OutgoingResponse.Headers.Add("Authorization", "jwt " + oHeader["Authorization"]);
                        WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", strLocationUrl);
                    }
                    else if (!string.IsNullOrWhiteSpace(strResult))
                    {
                        WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
                        WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", m_strWebsitehost + "/WIDGETS/PAYINSTANT/#/" +
                                                                                                              ((string.Compare(strShowHome, "YES") != 0) ? WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query :
                                                                                                                "?data=eyJ1cmxnb2JhY2siOiIvU0NEVFMvaW5kZXguaHRtbCNwYXltZW50In0%3D&" + WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query.Substring(1)) + "&bank=BBVAES");
                    }
                    else
                    {
                        WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
                        // With neither data nor result, the incoming query is dropped: the target
                        // is the widget root, or with YES the widget route carrying only the fixed
                        // data parameter.
                        WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", m_strWebsitehost + "/WIDGETS/PAYINSTANT" + ((string.Compare(strShowHome, "YES") != 0) ? "" : "/#/?data=eyJ1cmxnb2JhY2siOiIvU0NEVFMvaW5kZXguaHRtbCNwYXltZW50In0%3D"));
                    }
                }
                else if (string.Compare(bank, "natixis") == 0)
                {
                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", m_strWebsitehost + "/WIDGETS/PAYINSTANT" + ((string.Compare(strShowHome, "YES") != 0) ? "" : "/#/?data=eyJ1cmxnb2JhY2siOiIvU0NEVFMvaW5kZXguaHRtbCNwYXltZW50In0%3D"));
                }
            }
            catch (Exception e)
            {
                strMsgErreur = "ManageBankApiOtp error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";

                if (Debug)
                {
                    Console.WriteLine(strMsgErreur);
                }

                throw new System.Exception(strMsgErreur);
            }
        }

        /// <summary>
        /// Runs powershell.exe with -File followed by the argument and returns the captured
        /// standard output. A nonzero exit code or any non-whitespace text on standard error is
        /// treated as failure.
        /// </summary>
        private string m_RunPowershellScript(String p_strCmd)
        {
            int returnCode;

            String output = "";
            String err = "";
            String returnValue = "";

            try
            {
                ProcessStartInfo start = new ProcessStartInfo()
                {
                    FileName = "powershell.exe",
                    Arguments = "-File " + p_strCmd,
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    CreateNoWindow = true
                };

                Process process = Process.Start(start);

                // Standard error is drained asynchronously while standard output is read on this
                // thread; reading the two redirected pipes one after the other could leave the
                // child blocked on a full stderr pipe while this side waits for stdout to end.
                var errTask = process.StandardError.ReadToEndAsync();
                output = process.StandardOutput.ReadToEnd();
                err = errTask.Result;

                if (PAY.Debug)
                {
                    Console.WriteLine("Run Cmd [{0}] Output [{1}] Error[{2}]", p_strCmd, output, err);
                }

                // Waiting only after both streams are drained ensures ExitCode is available for
                // the check below.
                process.WaitForExit();
                returnCode = process.ExitCode;
                process.Close();

                // Gérer les erreurs
                if (returnCode != 0 || !string.IsNullOrWhiteSpace(err))
                {
                    throw new Exception(" Error [" + err + "]");
                }

                returnValue = output;
                return returnValue;
            }
            catch (Exception e)
            {
                // Every failure, including the method's own " Error [...]" exception, is rethrown
                // as ApplicationException with the message only; the inner exception and its stack
                // are not kept.
                throw new ApplicationException(e.Message);
            }
            finally
            {
                returnValue = null;
                output = null;
                err = null;
            }
        }

        /// <summary>
        /// Requires the mass follow-job right. One ADO connection from the user's ActiveConnection
        /// is passed by ref to RULES.CheckTrnRef for each reference in turn, and each JSON answer
        /// is appended in request order. If one check throws, the loop stops, the entries already
        /// added stay in the reply and error 14 is set.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public CheckTrnRefRep CheckTrnRef(CheckTrnRefReq p_oDataReq)
        {
            ADODB.Connection oAdoConn = new ADODB.Connection();
            Object missing = Type.Missing;
            JavaScriptSerializer jsonSerializer = new JavaScriptSerializer() { MaxJsonLength = Int32.MaxValue };

            if (Debug)
            {
                Console.WriteLine("CheckTrnRef method has been called");
            }

            CheckTrnRefRep oRep = new CheckTrnRefRep();
            oRep.error = new Erreur();

            // Init List
            oRep.TransactionReferenceList = new List<TrnRefData>();

            try
            {
                // Droit
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)PAY._RIGHT_MASS_FOLLOWJOB_))
                {
                    oRep.error.number = PAY._RIGHT_MASS_FOLLOWJOB_;
                    oRep.error.description = PAY._PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                oAdoConn.Open(m_oLoggedUser.ActiveConnection, "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);

                ZALDALIN.RULES oDataRules = new ZALDALIN.RULES();
                oDataRules.EntityName = p_oDataReq.origin;

                // A null TransactionReferenceList throws and is reported as error 14; an empty one
                // yields an empty reply with no rule calls, although the connection has already
                // been opened.
                for (int i = 0; i < p_oDataReq.TransactionReferenceList.Count; i++)
                {
                    string strRet = oDataRules.CheckTrnRef(p_oDataReq.TransactionReferenceList[i].TransactionReference, ref oAdoConn);

                    TrnRefData trnRefData = jsonSerializer.Deserialize<TrnRefData>(strRet);
                    oRep.TransactionReferenceList.Add(trnRefData);
                }
            }
            catch (Exception e)
            {
                oRep.error.number = 14;
                oRep.error.description = e.Message;

                if (PAY.Debug)
                {
                    Console.WriteLine("CheckTrnRef error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            finally
            {
                if (oAdoConn != null && oAdoConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oAdoConn.Close();
                }
            }

            return oRep;
        }

        /// <summary>
        /// Requires the job-list right. HISTORY receives DSN type 2 for an Oracle connection and 1
        /// otherwise, plus the connection string, then runs a paged query described by
        /// PayJobListParams.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayJobListRep PayJobList(PayJobListReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("PayJobList method has been called");
            }

            PayJobListRep oRep = new PayJobListRep();
            oRep.error = new Erreur();

            try
            {
                //Droit
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)PAY._RIGHT_MON_LISTJOB_))
                {
                    oRep.error.number = PAY._RIGHT_MON_LISTJOB_;
                    oRep.error.description = PAY._PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                ZALDALIN.HISTORY oDataPayJob = new ZALDALIN.HISTORY();

                if (m_oLoggedUser.IsOracleConnection())
                {
                    oDataPayJob.DsnFiType = 2;
                }
                else
                {
                    oDataPayJob.DsnFiType = 1;
                }

                oDataPayJob.DsnFi = m_oLoggedUser.ActiveConnection;

                ZALDALIN.PayJobListParams Parameters = new ZALDALIN.PayJobListParams();

                //Mapping champs (status = Jobstatus)
                Parameters.sortedcolumn = (p_oDataReq.sortedColumn == "status" ? "JOBSTATUS" : p_oDataReq.sortedColumn);
                Parameters.sortorder = p_oDataReq.sortOrder;
                Parameters.pagesize = p_oDataReq.pageSize;
                Parameters.currentpage = p_oDataReq.currentPage;
                Parameters.filter = new ZALDALIN.PayJobListFilter();

                // With no filter in the request, the ZALDALIN filter stays empty but non-null.
                if (p_oDataReq.filter != null)
                {
                    Parameters.filter.idjob = p_oDataReq.filter.idjob;
                    Parameters.filter.statusjob = p_oDataReq.filter.statusjob;
                    Parameters.filter.periodjob = p_oDataReq.filter.periodjob;
                }

                // totalRecords is a field of the reply passed by ref, so HISTORY writes the count
                // straight into the response.
                oRep.payjoblist = oDataPayJob.PayJobList(Parameters, ref oRep.totalRecords);
            }
            catch (Exception e)
            {
                oRep.error.number = 15;
                oRep.error.description = e.Message;

                if (PAY.Debug)
                {
                    Console.WriteLine("PayJobList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return oRep;
        }

        /// <summary>
        /// Returns the original JSON flow kept in the REQUEST column of DTSPAYJOB for one job id.
        /// Error codes: 21 for an unknown id, 22 for a null REQUEST, 23 when the stored request has
        /// no file, 20 for any exception.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayJsonFlowOriRep PayJsonFlowOri(PayJsonFlowOriReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("PayJsonFlowOri method has been called");
            }

            ADODB.Connection oAdoConn = new ADODB.Connection();
            ADODB.Command oAdoCmd = new ADODB.Command();
            ADODB.Recordset oAdoRs = new ADODB.Recordset();
            object ra = Type.Missing;
            String strQuery, strWith;

            PayJsonFlowOriRep oRep = new PayJsonFlowOriRep();
            oRep.error = new Erreur();
            strWith = "";

            try
            {
                // Droit
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)PAY._RIGHT_MON_LISTJOB_))
                {
                    oRep.error.number = PAY._RIGHT_MON_LISTJOB_;
                    oRep.error.description = PAY._PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Ouverture connexion
                oAdoConn.Open(m_oLoggedUser.ActiveConnection);

                // Providers whose DBMS name starts with "Microsoft" get the WITH (NOLOCK) table
                // hint; for any other provider the query is sent without it.
                if (((String)oAdoConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", StringComparison.CurrentCultureIgnoreCase))
                {
                    strWith = "WITH (NOLOCK)";
                }

                oAdoCmd.ActiveConnection = oAdoConn;

                // Mettere le resultat
                strQuery = "SELECT REQUEST FROM DTSPAYJOB " + strWith + "  WHERE DTSPAYJOB.IDJOB = ?";
                oAdoCmd.CommandText = strQuery;

                // The id is bound through the "?" placeholder as a 50-character adChar input
                // parameter instead of being concatenated into the SQL text.
                oAdoCmd.Parameters.Append(oAdoCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oDataReq.payidjob));

                oAdoRs = oAdoCmd.Execute(out ra, ra);
                oAdoCmd.Parameters.Delete("IDJOB");

                if (oAdoRs.EOF == false)
                {
                    if (Object.Equals(DBNull.Value, oAdoRs["REQUEST"]))
                    {
                        oRep.error.number = 22;
                        oRep.error.description = "NO REQUEST FOR THIS IDJOB.";
                    }
                    else
                    {
                        JavaScriptSerializer jsonSerializer = new JavaScriptSerializer();
                        jsonSerializer.MaxJsonLength = Int32.MaxValue;
                        // REQUEST holds a serialized PayRequest; only its file member, the flow
                        // itself, is returned.
                        PayRequest jsonobject = jsonSerializer.Deserialize<PayRequest>((String)oAdoRs["REQUEST"]);

                        if (string.IsNullOrWhiteSpace(jsonobject.file))
                        {
                            oRep.error.number = 23;
                            oRep.error.description = "NO JSON FLOW FOR THIS IDJOB.";
                        }
                        else
                        {
                            oRep.idjob = p_oDataReq.payidjob;
                            oRep.jsonori = jsonobject.file;
                        }
                    }
                }
                else
                {
                    oRep.error.number = 21;
                    oRep.error.description = "IDJOB IS UNKNOWN.";
                }

                // The recordset is closed only on the normal path; after an exception only the
                // connection is closed, in the finally block.
                oAdoRs.Close();
                oAdoRs = null;
            }
            catch (Exception e)
            {
                oRep.error.number = 20;
                oRep.error.description = e.Message;

                if (PAY.Debug)
                {
                    Console.WriteLine("PayJsonFlowOri error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            finally
            {
                // The state test avoids calling Close on a connection whose Open failed or never
                // ran, as after a permission failure.
                if (oAdoConn != null && oAdoConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oAdoConn.Close();
                }

            }

            return oRep;
        }
        #endregion
    }
}

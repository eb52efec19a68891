/*
 * Reports the state and results of a payment-control job identified by idjob. After a permission
 * check it reads the job row from DTSAFJOB and returns the stored error if the status is 3;
 * otherwise it deserializes the stored request and branches on its format. For JSON requests it
 * waits until DTSAFDATA has rows for the job, writes them as a trn_list JSON array to a temporary
 * file, zips and base64-encodes that file into the reply, and, when some element is still pending,
 * asks the provider to follow those responses. For other formats it reports IN PROGRESS while the
 * status is 0 or 1, and otherwise lists anomaly rows from DTSAFBANKFILECP for the request's file
 * id. One ADODB connection and one command serve every query, and exceptions inside the try block
 * become an error in the reply.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Linq;
using System.Web.Script.Serialization;
using System.Web;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Activation;
using ADODB;
using UMAPILib;
using SELLATOR;
using CYVOVO;
using DALLEMEX;
using DTSCOMMONPAY;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;
using XRTLogin;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        #region API method
        /// <summary>
        /// Error numbers set on the reply are the right's own number when permission is refused, 62
        /// for a caught exception, 63 for an unknown idjob and 64 for a job whose status is 3.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public FollowTrnCrtlRep FollowTrnCrtl(FollowTrnCrtlReq p_oDataReq)
        {
            if (Debug)
                Console.WriteLine("FollowTrnCrtl method has been called");
            FollowTrnCrtlRep _oRep = new FollowTrnCrtlRep();
            _oRep.error = new Erreur();
            // The reply echoes the requested idjob on every path, including refusal and errors.
            _oRep.idjob = p_oDataReq.idjob;
            Connection _oConn = new Connection();
            ADODB.Command _oCmd = new ADODB.Command();
            ADODB.Recordset _oRst = new Recordset();
            // Receives the affected-row count from each Execute call through its out parameter;
            // the value is never read afterwards.
            object _oRecordsAffected = System.Type.Missing;
            string _sTempFile = "";
            // These defaults apply to a non-Microsoft DBMS: no table hint, and DSN format 2, which
            // is later passed to CTRLPAY as DsnFiType.
            string sWithNoLock = "";
            short nDsnFmt = 2;
            string _sSql;
            try
            {
                // The right is checked before any connection is opened, so a refused call does no
                // database work.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_SEC_FOLLOWJOB_))
                {
                    _oRep.error.number = _RIGHT_SEC_FOLLOWJOB_;
                    _oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return _oRep;
                }
                _oConn.Open(m_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
                // The provider's DBMS Name property is matched case-insensitively; for example
                // "Microsoft SQL Server" switches on the WITH (NOLOCK) hint and DSN format 1.
                if (((string)_oConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                {
                    sWithNoLock = "WITH (NOLOCK)";
                    nDsnFmt = 1;
                }
                _oCmd.ActiveConnection = _oConn;
                // The GUID makes the path unique per call, and the idjob part goes through
                // ToFileNamePart, so idjob "A/B" yields a name ending in "_A_B_followtrnctrl.json"
                // on Windows.
                _sTempFile = Path.GetTempPath() + Guid.NewGuid().ToString() + "_" + ToFileNamePart(p_oDataReq.idjob) + "_followtrnctrl.json";
                _sSql = "";

                _sSql = "SELECT IDJOB,JOBSTATUS,JOBERROR,REQUEST FROM DTSAFJOB WHERE DTSAFJOB.IDJOB = ?";
                _oCmd.CommandText = _sSql;
                // The ? placeholder is bound by position to this fixed-length 50-character
                // parameter.
                _oCmd.Parameters.Append(_oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.idjob));

                _oRst = _oCmd.Execute(out _oRecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                // The parameter is removed straight after execution because the same command
                // object is reused; a leftover IDJOB would be bound to the next query's
                // placeholders.
                _oCmd.Parameters.Delete("IDJOB");
                if (!_oRst.EOF)
                {
                    // A NULL JOBERROR becomes an empty string, so status 3 can report an empty
                    // description.
                    string _sError = _oRst["JOBERROR"] is DBNull ? "" : _oRst["JOBERROR"];
                    int _nJobStatus = _oRst["JOBSTATUS"];
                    string _sIdJob = _oRst["IDJOB"];
                    string _sJsonReq = _oRst["REQUEST"];
                    // All needed fields are copied out first, since the recordset variable is
                    // reused for the next query.
                    _oRst.Close();
                    _oRst = null;
                    // Status 3 ends with error 64 and the stored job error text; no file is built.
                    if (_nJobStatus == 3)
                    {
                        _oRep.error.number = 64;
                        _oRep.error.description = _sError;
                    }
                    else
                    {
                        // MaxJsonLength is raised to Int32.MaxValue so a large stored request is
                        // not rejected by the serializer's default length limit.
                        PayPostTrnToCtrlReq _oPayPostTrnToCtrlReq = new System.Web.Script.Serialization.JavaScriptSerializer { MaxJsonLength = System.Int32.MaxValue }.Deserialize<PayPostTrnToCtrlReq>(_sJsonReq);

                        // The comparison is case-sensitive, so a format of "json" takes the
                        // non-JSON branch.
                        if (_oPayPostTrnToCtrlReq.format == "JSON")
                        {
                            //On envoie le résultat si tout est traité 							
                            _sSql = "SELECT COUNT(*) AS CNT FROM DTSAFDATA " + sWithNoLock + " WHERE DTSAFDATA.IDJOB = ?";
                            // The count uses the NOLOCK hint only when the DBMS was detected as
                            // Microsoft.
                            _oCmd.CommandText = _sSql;
                            _oCmd.Parameters.Append(_oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, _sIdJob));
                            _oRst = _oCmd.Execute(out _oRecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                            _oCmd.Parameters.Delete("IDJOB");
                            // No DTSAFDATA rows yet means the job is still running; otherwise the
                            // message is left untouched and tested below.
                            if (_oRst["CNT"] == 0)
                                _oRep.message = "IN PROGRESS";
                            _oRst.Close();
                            _oRst = null;
                            // The list is built whenever the message is not exactly "IN PROGRESS".
                            if (String.Compare(_oRep.message, "IN PROGRESS") != 0)
                            {
                                // These three values are filled while rows are streamed and drive
                                // the provider call after the file is written.
                                bool _bIsPendingTrn = false;
                                string _sProvider = "";
                                string _sResponseId = "";
                                using (StreamWriter _oTmp = new StreamWriter(_sTempFile))
                                {
                                    _oTmp.Write("{\"trn_list\":[");
                                    // Rows must match both the idjob and the origin as VPNAME; an
                                    // origin that does not match gives the array {"trn_list":[]}.
                                    _sSql = "SELECT ELMNTID,ELMNTSTATUS,ELMNTSTATUSMOTIF,ELMNTSTATUSDATE,RESPONSEID,PROVIDER " +
                                            "FROM DTSAFJOB, DTSAFDATA WHERE DTSAFJOB.IDJOB = DTSAFDATA.IDJOB " +
                                            "AND DTSAFJOB.VPNAME = ? AND DTSAFJOB.IDJOB = ?";
                                    _oCmd.CommandText = _sSql;
                                    string _sOrigin = p_oDataReq.origin ?? "";
                                    // A null origin is bound as an empty string, and Math.Max
                                    // keeps the declared parameter size at least 1.
                                    _oCmd.Parameters.Append(_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, _sOrigin.Length), _sOrigin));
                                    _oCmd.Parameters.Append(_oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.idjob));
                                    _oRst = _oCmd.Execute(out _oRecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                                    _oCmd.Parameters.Delete("VPNAME");
                                    _oCmd.Parameters.Delete("IDJOB");
                                    bool _bFirstTrn = true;
                                    bool _bFirstId = true;
                                    while (!_oRst.EOF)
                                    {
                                        string _sStatus = ((string)_oRst["ELMNTSTATUS"]).Trim();
                                        // The provider is taken from the first pending row only;
                                        // later pending rows add their RESPONSEID but never change
                                        // the provider.
                                        if (_sStatus == "pending" && !_bIsPendingTrn)
                                        {
                                            _bIsPendingTrn = true;
                                            _sProvider = ((string)_oRst["PROVIDER"]).Trim();
                                        }
                                        // Pending response ids are joined with commas, e.g. R1
                                        // then R2 gives "R1,R2".
                                        if (_sStatus == "pending")
                                        {
                                            if (_bFirstId)
                                                _sResponseId = ((string)_oRst["RESPONSEID"]).Trim();
                                            else
                                                _sResponseId += "," + ((string)_oRst["RESPONSEID"]).Trim();
                                            _bFirstId = false;
                                        }
                                        // _bFirstTrn puts a comma before every element except the
                                        // first, so the array stays valid JSON, including when it
                                        // is empty.
                                        _oTmp.Write((_bFirstTrn ? "" : ",") + "{");
                                        // Values fill the placeholders by composite formatting;
                                        // only the motif is JavaScript-string-encoded, while
                                        // ELMNTID, the trimmed status and the date are written in
                                        // their default string form.
                                        _oTmp.Write("\"reftrn\":\"{0}\",\"statustrn\":\"{1}\",\"status_datetrn\":\"{2}\",\"status_motiftrn\":\"{3}\"",
                                                        _oRst["ELMNTID"],
                                                        ((string)_oRst["ELMNTSTATUS"]).Trim(),
                                                        _oRst["ELMNTSTATUSDATE"],
                                                        _oRst["ELMNTSTATUSMOTIF"] is DBNull ? "" : HttpUtility.JavaScriptStringEncode(_oRst["ELMNTSTATUSMOTIF"]));
                                        _oTmp.Write("}");
                                        _bFirstTrn = false;
                                        _oRst.MoveNext();
                                    }
                                    _oRst.Close();
                                    _oRst = null;
                                    _oTmp.Write("]}");
                                }
                                // The file is read back after the using block has closed the
                                // writer, so all written text is included before it is zipped and
                                // base64-encoded.
                                _oRep.file = System.Convert.ToBase64String(JsonHelpers.Zip(System.IO.File.ReadAllText(_sTempFile)));

                                // An empty message together with a file marks a finished result.
                                _oRep.message = "";
                                if (_bIsPendingTrn)
                                {
                                    // The controller receives the origin, the DSN format chosen
                                    // above, the user's connection string and code, and the debug
                                    // flag.
                                    ZALDALIN.CTRLPAY _oCtrlPayOnLine = new ZALDALIN.CTRLPAY();
                                    _oCtrlPayOnLine.EntityName = p_oDataReq.origin;
                                    _oCtrlPayOnLine.DsnFiType = nDsnFmt;
                                    _oCtrlPayOnLine.DsnFi = m_oLoggedUser.ActiveConnection;
                                    _oCtrlPayOnLine.UserName = m_oLoggedUser.Code;
                                    _oCtrlPayOnLine.DebugMode = Debug;

                                    // The provider must match exactly; any other value throws,
                                    // which the catch turns into error 62 while the file already
                                    // placed in the reply stays there.
                                    switch (_sProvider)
                                    {
                                        #region TRUSTPAIR
                                        case "TRUSTPAIR":
                                            {
                                                string Mode = "";
                                                string BearerToken = "";

                                                // Keys are tried as origin_workgroup first and then
                                                // origin_DEFAULT; origin "X" with workgroup "W1"
                                                // tries "X_W1", then "X_DEFAULT", and throws if
                                                // neither exists.
                                                if (HashTrustpairMode.ContainsKey(p_oDataReq.origin + "_" + m_oLoggedUser.Workgroup))
                                                {
                                                    Mode = HashTrustpairMode[p_oDataReq.origin + "_" + m_oLoggedUser.Workgroup].ToString();
                                                }
                                                else if (HashTrustpairMode.ContainsKey(p_oDataReq.origin + "_DEFAULT"))
                                                {
                                                    Mode = HashTrustpairMode[p_oDataReq.origin + "_DEFAULT"].ToString();
                                                }
                                                else
                                                {
                                                    throw new Exception("Mode not found [" + p_oDataReq.origin + "_DEFAULT] or [" + p_oDataReq.origin + "_" + m_oLoggedUser.Workgroup + "]");
                                                }

                                                // Looked up the same way as the mode, independently
                                                // of it, so the two values may come from different
                                                // keys.
                                                if (HashTrustpairBearerToken.ContainsKey(p_oDataReq.origin + "_" + m_oLoggedUser.Workgroup))
                                                {
                                                    BearerToken = HashTrustpairBearerToken[p_oDataReq.origin + "_" + m_oLoggedUser.Workgroup].ToString();
                                                }
                                                else if (HashTrustpairBearerToken.ContainsKey(p_oDataReq.origin + "_DEFAULT"))
                                                {
                                                    BearerToken = HashTrustpairBearerToken[p_oDataReq.origin + "_DEFAULT"].ToString();
                                                }
                                                else
                                                {
                                                    throw new Exception("Bearer Token not found [" + p_oDataReq.origin + "_DEFAULT] or [" + p_oDataReq.origin + "_" + m_oLoggedUser.Workgroup + "]");
                                                }
                                                // The comma-joined pending response ids and the
                                                // trimmed idjob are handed to the provider
                                                // follow-up.
                                                _oCtrlPayOnLine.FollowValidPayByTrustpair(Mode, BearerToken, _sResponseId, _sIdJob.Trim());
                                            }
                                            break;
                                        #endregion
                                        default:
                                            throw new Exception("Unknown provider [" + _sProvider + "]");
                                    }
                                }
                            }
                            else
                            {
                                // While no data rows exist, the event registered for the user's
                                // workgroup in ShutdownPayEventTask3 is set, if there is one.
                                if (ShutdownPayEventTask3.ContainsKey(m_oLoggedUser.Workgroup)) ShutdownPayEventTask3[m_oLoggedUser.Workgroup].Set();
                            }
                        }
                        else
                        {
                            // For non-JSON formats, status 0 or 1 means still running; any other
                            // status except 3, which was handled earlier, produces the anomaly
                            // list.
                            if (_nJobStatus == 0 || _nJobStatus == 1)
                            {
                                _oRep.message = "IN PROGRESS";
                                if (ShutdownPayEventTask3.ContainsKey(m_oLoggedUser.Workgroup)) ShutdownPayEventTask3[m_oLoggedUser.Workgroup].Set();
                            }
                            else
                            {
                                using (StreamWriter _oTmp = new StreamWriter(_sTempFile))
                                {
                                    _oTmp.Write("{\"trn_list\":[");
                                    // Only rows with AFANOID 1 for the request's file id are
                                    // listed.
                                    _sSql = "SELECT POSITION,HPNUM,AFANODESC,CTL_REF_TRANS FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.AFANOID = 1 AND DTSAFBANKFILECP.FILE_ID = ?";
                                    _oCmd.CommandText = _sSql;
                                    // The file id is bound as text; the ?? guards a null
                                    // conversion result, and Math.Max keeps the size at least 1.
                                    string _sFileId = System.Convert.ToString(_oPayPostTrnToCtrlReq.fileid) ?? "";
                                    _oCmd.Parameters.Append(_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, _sFileId.Length), _sFileId));
                                    _oRst = _oCmd.Execute(out _oRecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                                    _oCmd.Parameters.Delete("FILE_ID");
                                    bool _bFirstTrn = true;
                                    while (!_oRst.EOF)
                                    {
                                        // The suffix locates the row, e.g. file id 7, position 3
                                        // and HPNUM 12 give " [7,3,12]", appended to the encoded
                                        // reference.
                                        string _sMsg = " [" + _oPayPostTrnToCtrlReq.fileid + "," + _oRst["POSITION"] + "," + _oRst["HPNUM"] + "]";
                                        _oTmp.Write((_bFirstTrn ? "" : ",") + "{");
                                        // Each of these rows is reported with status "anomaly" and
                                        // an empty status date.
                                        _oTmp.Write("\"reftrn\":\"{0}\",\"statustrn\":\"anomaly\",\"status_datetrn\":\"\",\"status_motiftrn\":\"{1}\"",
                                                        (_oRst["CTL_REF_TRANS"] is DBNull ? "" : HttpUtility.JavaScriptStringEncode(_oRst["CTL_REF_TRANS"])) + _sMsg,
                                                        _oRst["AFANODESC"] is DBNull ? "" : HttpUtility.JavaScriptStringEncode(_oRst["AFANODESC"]));
                                        _oTmp.Write("}");
                                        _bFirstTrn = false;
                                        _oRst.MoveNext();
                                    }
                                    _oRst.Close();
                                    _oRst = null;
                                    _oTmp.Write("]}");
                                }
                                _oRep.file = System.Convert.ToBase64String(JsonHelpers.Zip(System.IO.File.ReadAllText(_sTempFile)));

                                _oRep.message = "";
                            }
                        }
                    }
                }
                else
                {
                    // No row for the idjob gives error 63, with no file and no message set.
                    _oRst.Close(); _oRst = null;
                    _oRep.error.number = 63;
                    _oRep.error.description = "IDJOB IS UNKNOWN.";
                }
                // The connection is closed here only on the normal path; the catch block handles
                // the failing path.
                _oCmd = null;
                _oConn.Close(); _oConn = null;
            }
            catch (Exception _e) //Unknown Error
            {
                // Any exception in the try block becomes error 62 carrying the exception message;
                // details are printed only in Debug mode.
                _oRep.error.number = 62;
                _oRep.error.description = _e.Message;
                if (Debug)
                    Console.WriteLine("FollowTrnCrtl error : HResult = [" + _e.HResult + "] ,Message = [" + _e.Message + "], StackTrace = ["
                                        + _e.StackTrace + "]");
                // The state test avoids closing a connection that never opened, for example when
                // Open itself threw.
                if (_oConn != null && _oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    _oConn.Close();
            }
            // Cleanup runs after both the normal and the failing path; the file stays on disk when
            // Debug or KeepTmpFile is set.
            if (_sTempFile != "" && File.Exists(_sTempFile))
            {
                if (!Debug && !KeepTmpFile)
                    File.Delete(_sTempFile);
            }
            return _oRep;
        }
        #endregion

        /// <summary>
        /// Null or empty input gives an empty string; otherwise each character invalid in a file
        /// name is replaced by an underscore, keeping the length unchanged.
        /// </summary>
        private static string ToFileNamePart(string p_sValue)
        {
            if (string.IsNullOrEmpty(p_sValue))
                return "";
            char[] _aInvalid = Path.GetInvalidFileNameChars();
            return new string(p_sValue.Select(c => _aInvalid.Contains(c) ? '_' : c).ToArray());
        }
    }
}

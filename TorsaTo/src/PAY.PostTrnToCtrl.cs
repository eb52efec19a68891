/*
 * Checks a treasury-transaction control request, writes any inline file to disk and does a rough
 * validation of it when it is JSON, then inserts a new job row into DTSAFJOB with status 0. It
 * then signals the workgroup's event in ShutdownPayEventTask3, presumably so a background worker
 * picks up the job. Errors never escape: validation failures return early with codes 51 to 54 or
 * the permission code, and any exception becomes code 50 with idjob cleared. The temporary file is
 * deleted in finally unless Debug or KeepTmpFile is set.
 */
using System;
using System.IO;
using System.Text;
using System.Web.Script.Serialization;
using ADODB;
using SwaggerWcf.Attributes;
using UMAPILib;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Post treasury transactions to control.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayPostTrnToCtrlRep PayPostTrnToCtrl(PayPostTrnToCtrlReq p_oDataReq)
        {
            string strFile = "";
            string strIDJob;
            PayPostTrnToCtrlRep oReply;
            Connection oConnection;
            Command oCommand;
            object objRetval;

            if (Debug)
            {
                Console.WriteLine("PayPostTrnToCtrl method has been called");
            }

            Guid guidIDJob = Guid.NewGuid();
            // The upper-case GUID becomes the job key in DTSAFJOB and is returned to the caller as
            // idjob only when the insert succeeds.
            strIDJob = guidIDJob.ToString().ToUpper();

            oReply = new PayPostTrnToCtrlRep();
            oReply.error = new Erreur();
            oConnection = new Connection();
            oCommand = new Command();

            // Missing parameter
            objRetval = Type.Missing;

            try
            {
                // The permission check runs before any parameter check, and the error number
                // reuses the right's constant as its code.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_SEC_VALIDJOB_))
                {
                    oReply.error.number = _RIGHT_SEC_VALIDJOB_;
                    oReply.error.description = _PERMISSION_ERROR_MSG_;
                    return oReply;
                }

                // Missing parameter
                if (string.IsNullOrWhiteSpace(p_oDataReq.file) && string.IsNullOrWhiteSpace(p_oDataReq.fileid))
                {
                    // Either inline content (file) or a reference (fileid) is enough; with only
                    // fileid nothing is written to disk, so the JSON check below is skipped.
                    oReply.error.number = 54;
                    oReply.error.description = "No data to control.";
                    return oReply;
                }

                // Missing parameter
                if (p_oDataReq.mode == "0")
                {
                    // Mode "0" only needs a rule and never checks provider; any other mode, null
                    // included, needs provider "0" or "100".
                    if (string.IsNullOrEmpty(p_oDataReq.rule))
                    {
                        oReply.error.number = 51;
                        oReply.error.description = "Rule is empty.";
                        return oReply;
                    }
                }
                // Missing parameter
                else if (string.IsNullOrEmpty(p_oDataReq.provider))
                {
                    oReply.error.number = 52;
                    oReply.error.description = "Provider is empty.";
                    return oReply;
                }
                // Invalid parameter
                else if (p_oDataReq.provider != "0" && p_oDataReq.provider != "100")
                {
                    oReply.error.number = 53;
                    oReply.error.description = "Provider not supported.";
                    return oReply;
                }

                // On enregistre si besoin le fichier fourni dans le dossier des fichiers à traiter.
                if (!string.IsNullOrWhiteSpace(p_oDataReq.file))
                {
                    // strFile stays empty unless this runs, and the finally block uses that to
                    // decide whether there is a file to delete.
                    strFile = JsonHelpers.UnzipInFile(Convert.FromBase64String(p_oDataReq.file), strIDJob, "post", false);
                }

                // On réalise une vérification basique sur les fichiers JSON fourni afin d'éviter des fichiers trop pourris (on compte simplement les accolades et leurs types)
                if (p_oDataReq.format == "JSON" && strFile != "")
                {
                    // Each pair counts lines that hold a key (the _D counter) and lines where that
                    // key has one of its allowed values, via m_SearchPattern on each line; braces
                    // are counted the same way.
                    int iBufferSize = 512;
                    int iCountReqStart = 0;
                    int iCountReqEnd = 0;

                    int iCountReqS_D = 0;
                    int iCountReqS_E = 0;

                    int iCountReqF_D = 0;
                    int iCountReqF_C = 0;

                    int iCountReqT_D = 0;
                    int iCountReqT_C = 0;

                    using (FileStream oFileStream = File.OpenRead(strFile))
                    using (StreamReader oStreamReader = new StreamReader(oFileStream, Encoding.UTF8, true, iBufferSize))
                    {
                        string strLine;
                        while ((strLine = oStreamReader.ReadLine()) != null)
                        {
                            m_SearchPattern(ref iCountReqStart, strLine, "{");
                            m_SearchPattern(ref iCountReqEnd, strLine, "}");

                            m_SearchPattern(ref iCountReqS_D, strLine, "\"TransactionType\"");
                            m_SearchPattern(ref iCountReqS_E, strLine, "(\"TransactionType\")(\\s*:\\s*)(\"TREA\"|\"SUPP\")");

                            m_SearchPattern(ref iCountReqF_D, strLine, "\"DebtorAcctType\"");
                            m_SearchPattern(ref iCountReqF_C, strLine, "(\"DebtorAcctType\")(\\s*:\\s*)(\"0\"|\"1\"|\"2\")");

                            m_SearchPattern(ref iCountReqT_D, strLine, "\"CreditorAcctType\"");
                            m_SearchPattern(ref iCountReqT_C, strLine, "(\"CreditorAcctType\")(\\s*:\\s*)(\"0\"|\"1\"|\"2\")");
                        }
                    }

                    // The file is rejected unless braces are present and balanced, and every key
                    // occurrence also matched its allowed-value pattern. For example, 3
                    // TransactionType keys with only 2 set to TREA or SUPP gives 3 != 2 and a
                    // rejection, as does a file with no TransactionType at all. The format test is
                    // case-sensitive.
                    if ((iCountReqStart == 0 || iCountReqEnd == 0 || iCountReqStart != iCountReqEnd) ||
                        (iCountReqS_D == 0 || iCountReqS_E == 0 || iCountReqS_D != iCountReqS_E) ||
                        (iCountReqF_D == 0 || iCountReqF_C == 0 || iCountReqF_D != iCountReqF_C) ||
                        (iCountReqT_D == 0 || iCountReqT_C == 0 || iCountReqT_D != iCountReqT_C)
                    )
                        throw new ApplicationException("One not validated JSON file was supplied.");
                }

                // Origin is checked only after the file is written; the exception goes to the
                // catch (code 50) and finally still removes the file.
                if (string.IsNullOrWhiteSpace(p_oDataReq.origin))
                    throw new ApplicationException("Bad origin application was supplied.");

                oReply.idjob = strIDJob;

                oConnection.Open(m_oLoggedUser.ActiveConnection);
                oCommand.ActiveConnection = oConnection;

                // The limit is raised because the serialized request includes the base64 file
                // field, and the whole request is stored in the REQUEST column.
                var serializer = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue };
                string strRequest = serializer.Serialize(p_oDataReq);

                // The ? placeholders are positional, so parameters must be appended in this exact
                // order: IDJOB, REQUEST, WORKGROUP, VPNAME, PROVIDER, CTRLTYPE. JOBSTATUS and
                // DATECREA are set inline.
                oCommand.CommandText = "INSERT INTO DTSAFJOB (IDJOB,JOBSTATUS,DATECREA,REQUEST,WORKGROUP,VPNAME,PROVIDER,CTRLTYPE) VALUES (?,0,{fn now()},?,?,?,?,?)";
                oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, oReply.idjob));
                oCommand.Parameters.Append(oCommand.CreateParameter("REQUEST", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Int32.MaxValue, strRequest));
                oCommand.Parameters.Append(oCommand.CreateParameter("WORKGROUP", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, m_strWebWorkgroup));
                oCommand.Parameters.Append(oCommand.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oDataReq.origin));
                // Only provider "0" maps to TRUSTPAIR; anything else maps to SAGE, including a
                // mode "0" request whose provider was never checked, such as a null provider.
                oCommand.Parameters.Append(oCommand.CreateParameter("PROVIDER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, (p_oDataReq.provider == "0" ? "TRUSTPAIR" : "SAGE")));
                oCommand.Parameters.Append(oCommand.CreateParameter("CTRLTYPE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, "TRANSACTION"));
                object objParameters = Type.Missing;
                // adExecuteNoRecords tells ADO the statement returns no rowset.
                oCommand.Execute(out objRetval, ref objParameters, (int)ExecuteOptionEnum.adExecuteNoRecords);

                // Once oConnection is null, a failure in the signalling step reaches the catch
                // without any connection to close.
                oCommand = null;
                oConnection.Close();
                oConnection = null;

                // On envoi le signal du nouveau job au WS
                if (ShutdownPayEventTask3.ContainsKey(m_oLoggedUser.Workgroup)) ShutdownPayEventTask3[m_oLoggedUser.Workgroup].Set();
            }
            catch (Exception ex)
            {
                // Clearing idjob tells the caller that no job was queued, even if the insert had
                // already run.
                oReply.idjob = "";
                oReply.error.number = 50;
                oReply.error.description = ex.Message;
                
                if (Debug)
                {
                    Console.WriteLine(
                        "PayPostTrnToCtrl error : " 
                        + "HResult = [" + ex.HResult + "] ," 
                        + "Message = [" + ex.Message + "], "
                        + "StackTrace = [" + ex.StackTrace + "]"
                    );
                }

                // The connection may never have been opened if the failure happened during
                // validation or file handling.
                if (oConnection != null && oConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oConnection.Close();
                }
            }
            finally
            {
                if (strFile != "")
                {
                    // Debug or KeepTmpFile keeps the written file on disk for inspection.
                    if (File.Exists(strFile) && !Debug && !KeepTmpFile)
                    {
                        File.Delete(strFile);
                    }
                }
            }

            return oReply;
        }
    }
}

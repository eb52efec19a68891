/*
 * Reports on a payment generation job by reading its job row, its batches and their transfers from
 * the database, and returning either a status message, an error, or a gzip-style zipped,
 * base64-encoded JSON document. One ADO connection and one reused Command run every query in turn.
 * The JSON is written piece by piece to a temp file and then read back, zipped and deleted. For
 * files whose status needs an external check, a configured script is run and its output becomes
 * that file's status. Any exception ends in error number 12 with the exception message.
 */
using System;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Web;
using System.Reflection;
using System.Web;
using System.Diagnostics;
using System.ServiceModel.Activation;
using System.IO.Compression;
using UMAPILib;
using DevTrends.WCFDataAnnotations;
using System.Runtime.Serialization.Json;
using System.Text.RegularExpressions;
using System.Security.Cryptography;
using System.Web.UI.WebControls;
using ADODB;
using SwaggerWcf.Attributes;
using Connection = ADODB.Connection;
using Command = ADODB.Command;
using Recordset = ADODB.Recordset;
using System.ServiceModel.Security;

namespace TorsaTo
{
    /// <summary>
    /// DTS services to works with DTS CLOUD API
    /// </summary>
    public partial class PAY : IPAY
    {
        #region FollowBatch methods
        #region FollowBatch Service
        /// <summary>
        /// Permit to inquire CFONB payment file geneation progress and status
        /// </summary>
        /// <param name="p_oDataReq">parameters from url</param>
        /// <returns>information about CFONB payment file geneation progress and status</returns>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public FollowBatchRep FollowBatch(FollowBatchReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("FollowBatch method has been called");

	        // The response always carries an error object and echoes the requested idjob, so
	        // callers can read both even when the method returns early.
	        FollowBatchRep ServiceRep = new FollowBatchRep();
            ServiceRep.error = new Erreur();
            ServiceRep.idjob = p_oDataReq.idjob;
   	
           	// A single connection, command and recordset are reused by every query below. Each
           	// query replaces CommandText on the same command, so parameters must be removed after
           	// each run.
           	Connection objApiConnection = new Connection();
	        Command objApiCommand = new Command();
            Recordset objRecordSet = new Recordset();
            // Type.Missing is only a placeholder for the out argument of Execute. The number of
            // affected rows is never read.
            Object RecordsAffected = Type.Missing;
            string strRTempFile = "";
            // Holds the table hint added after table names in the batch-list query, the progress
            // count query and the error query. It stays empty for non-Microsoft providers, so the
            // same SQL text works on both.
            string strWhereClauseLockType = "";
            
            string strApiSQL = "";

            try {
                // The permission check runs before any connection is opened. A refused caller gets
                // the right's own code as the error number and no database work is done.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MASS_FOLLOWJOB_))
                {
                    ServiceRep.error.number = _RIGHT_MASS_FOLLOWJOB_;
                    ServiceRep.error.description = _PERMISSION_ERROR_MSG_;
                    return ServiceRep;
                }

                // Opens with the connection string held by the logged-in user. The empty user and
                // password and the -1 options leave the credentials to that string.
                objApiConnection.Open(m_oLoggedUser.ActiveConnection,"","",-1);

                // The provider's "DBMS Name" property is compared case-insensitively. Any name
                // starting with "Microsoft" turns on the NOLOCK hint.
                if (objApiConnection.Properties["DBMS Name"].Value.StartsWith("Microsoft", true, null))
                {
		            strWhereClauseLockType += "WITH (NOLOCK)";
                }

                objApiCommand.ActiveConnection = objApiConnection;

                // The GUID prefix keeps names unique when the same idjob is polled at the same
                // time. Example: a job "J42" gives a file such as
                // "<temp>\<guid>_J42_followbatch.json".
                strRTempFile = Path.GetTempPath() + Guid.NewGuid().ToString() + "_" + p_oDataReq.idjob + "_followbatch.json";

                string strBatchSQL ="";
                strApiSQL = "SELECT IDJOB,JOBSTATUS,JOBERROR FROM DTSPAYJOB WHERE DTSPAYJOB.IDJOB = ?";
                objApiCommand.CommandText = strApiSQL;
                // The job id is bound as a fixed-length char parameter of size 50, not written
                // into the SQL text.
                objApiCommand.Parameters.Append(objApiCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oDataReq.idjob));

                objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                // Removed right away because the next statement reuses this command with new text.
                // A leftover IDJOB parameter would not match that statement's placeholders.
                objApiCommand.Parameters.Delete("IDJOB");

                // No row means the job id is unknown, which is handled by the final else with
                // error 13.
                if (!objRecordSet.EOF)
                {   
                    // A NULL job error becomes an empty string, so the description below is never
                    // null.
                    string strJobError = (!DBNull.Value.Equals(objRecordSet["JOBERROR"])) ? objRecordSet["JOBERROR"] : "";
                    int intJobStatus = (int)objRecordSet["JOBSTATUS"];
                    string strJobId = objRecordSet["IDJOB"];
                    objRecordSet.Close();
                    objRecordSet = null;

                    //3: Geneation terminee avec erreurs
                    //13: Generation arretee
                    if (intJobStatus == 3 || intJobStatus == 13)
                    {
                        // Error number 14 carries the job's own error text for these two stopped
                        // states. No file or batch lookup is done.
                        ServiceRep.error.number = 14;
                        ServiceRep.error.description = strJobError;
                    } else {

                        // Lists every batch attached to the job's original files. The job id read
                        // back from the job row is used, not the raw request value.
                        strBatchSQL = "SELECT DTSPAYBATCH.IDBATCH FROM DTSPAYORIFILE "+strWhereClauseLockType+",DTSPAYBATCH "+strWhereClauseLockType+" WHERE DTSPAYORIFILE.IDFILE = DTSPAYBATCH.IDFILE AND DTSPAYORIFILE.IDJOB = '" + strJobId + "'";
                        objApiCommand.CommandText = strBatchSQL;

                        objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                        // An empty batch list is treated as "not started yet" in the else branch
                        // further down, rather than as an error.
                        if (!objRecordSet.EOF)
                        {
                            // Builds a comma-separated id list for the IN clauses below. Example:
                            // batch rows 4, 7 and 9 give "4,7,9".
                            string strBatchIds = "";
                            while (!objRecordSet.EOF) {

                                if (String.IsNullOrEmpty(strBatchIds)) {
                                    strBatchIds = ((int)objRecordSet["IDBATCH"]).ToString();
                                } else {
                                    strBatchIds += "," + ((int)objRecordSet["IDBATCH"]).ToString();
                                }

                                objRecordSet.MoveNext();
                            }
                            objRecordSet.Close();
                            objRecordSet = null;

                            // A null origin becomes an empty string, so the VPNAME parameter
                            // always has a value.
                            string strOrigin = p_oDataReq.origin ?? "";
                            // The declared parameter size must be at least 1. Example: origin
                            // "ABC" gives size 3, and an empty origin gives size 1.
                            int intOriginSize = Math.Max(1, strOrigin.Length);

                            // Counts temporary transfer rows for this origin and these batches
                            // that have no control error yet. Such rows mean the import is still
                            // being processed.
                            strBatchSQL = "SELECT count(*) AS CNT FROM DTSPAYIMPXML "+strWhereClauseLockType+",DTSPAYVIR_TMP "+strWhereClauseLockType+" WHERE DTSPAYVIR_TMP.VPNAME = ? AND DTSPAYIMPXML.IDTRSVIR = DTSPAYVIR_TMP.IDTRSVIR AND DTSPAYVIR_TMP.IDBATCH IN (" + strBatchIds + ") AND VIRTMPERROR IS NULL";
                            objApiCommand.CommandText = strBatchSQL;
                            objApiCommand.Parameters.Append(objApiCommand.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, intOriginSize, strOrigin));
                            
                            objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                            objApiCommand.Parameters.Delete("VPNAME");
                            // Any pending row makes the whole answer "IN PROGRESS", and the JSON
                            // build below is skipped.
                            if ((int)objRecordSet["CNT"] > 0) {
                                ServiceRep.message = "IN PROGRESS";
                            }
                            objRecordSet.Close();
                            objRecordSet = null;

                            // The message is still null when nothing is pending. String.Compare
                            // then returns non-zero, so the report is built.
                            if (String.Compare(ServiceRep.message, "IN PROGRESS") != 0) {

                                // The writer is disposed at the end of this block, which flushes
                                // everything before the file is read back below.
                                using (StreamWriter swFile = new StreamWriter(strRTempFile))
                                {
                                    swFile.Write("{");

                                    // Marks whether file_list has been opened. It decides the
                                    // comma before each file entry, whether "]" is written, and
                                    // which remittance and transfer queries are used.
                                    bool bolRecordWrittem = false;

                                    string strActionExit = "";

                                    // One row per generated file for the job. Each row becomes one
                                    // file_list entry.
                                    strBatchSQL = "SELECT IDFIC,RECDATE,FILEERROR,FILESTATUS,FILEREFEXT FROM DTSPAYGENFILE WHERE IDJOB = '" + strJobId + "'";
                                    objApiCommand.CommandText = strBatchSQL;
                                    objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                                    while (!objRecordSet.EOF)
                                    {
                                        // The list header is written only when the first row
                                        // arrives, so a job with no generated files has no
                                        // file_list key at all.
                                        if (!bolRecordWrittem)
                                        {
                                            swFile.Write("\"file_list\":[");
                                        }

                                        // Status values other than 50008 and 50009 all map to
                                        // FileGenerated. 50008 needs an external reference check,
                                        // and 50009 maps to an error label.
                                        if ((int)objRecordSet["FILESTATUS"] != 50009 && (int)objRecordSet["FILESTATUS"] != 50008)
                                        {
                                            strActionExit = "FileGenerated";
                                        } 
                                        else if ((int)objRecordSet["FILESTATUS"] == 50008)
                                        {

                                                // FILEREFEXT is trimmed before comparison, so padded
                                                // values from fixed-width columns still match the
                                                // two fixed markers.
                                                string strActionExitCode = (!DBNull.Value.Equals(objRecordSet["FILEREFEXT"])) ? ((string)objRecordSet["FILEREFEXT"]).Trim() : "";

                                                // The two fixed markers are mapped straight to
                                                // labels. Any other reference, including an empty
                                                // one, goes through the script lookup below.
                                                if (String.Compare(strActionExitCode, "NO ACTION") == 0)
                                                {
                                                    strActionExit = "ExitPostGenerationSuccessWithNoAction";
                                                }
                                                else if (String.Compare(strActionExitCode, "DEPOSITED FILE") == 0)
                                                {
                                                    strActionExit = "ExitPostGenerationSuccessDepositedFile";
                                                }
                                                else
                                                {
                                                    strActionExit = "";
                                                    string strFollowFileCLIKey = "";
                                                    // The script command is looked up first by origin
                                                    // and web workgroup, then by origin and "DEFAULT".
                                                    // If neither exists, the key stays empty and no
                                                    // script runs. A null origin concatenates as an
                                                    // empty string.
                                                    if (HashFollowFileCmd.ContainsKey(p_oDataReq.origin + "_" + m_strWebWorkgroup))
                                                    {
                                                        strFollowFileCLIKey = p_oDataReq.origin + "_" + m_strWebWorkgroup;
                                                    } else if (HashFollowFileCmd.ContainsKey(p_oDataReq.origin + "_" + "DEFAULT"))
                                                    {
                                                        strFollowFileCLIKey = p_oDataReq.origin + "_" + "DEFAULT";
                                                    }

                                                    if (Debug)
                                                    { 
                                                        Console.WriteLine("FollowFileCmd : ["+strFollowFileCLIKey+"]");
                                                    }

                                                    // The script also runs only when there is a
                                                    // non-blank external reference to substitute for
                                                    // $idjobext$. Otherwise strActionExit stays empty.
                                                    if (HashFollowFileCmd.ContainsKey(strFollowFileCLIKey) && !String.IsNullOrWhiteSpace(strActionExitCode))
                                                    {

                                                        string strFollowFileCLIName = "";
                                                        int intFollowIndex;
                                                        // The command text must contain " -". Everything
                                                        // before it is the executable and the rest, leading
                                                        // space included, is the argument list. Without "
                                                        // -", IndexOf returns -1, Substring throws, and the
                                                        // caller gets error 12.
                                                        intFollowIndex = HashFollowFileCmd[strFollowFileCLIKey].ToString().IndexOf(" -");

                                                        strFollowFileCLIName = HashFollowFileCmd[strFollowFileCLIKey].ToString().Substring(0, intFollowIndex);

                                                        // A path that exists as written is used as is.
                                                        // Otherwise the name is resolved under the install
                                                        // path's Tasks folder. Either way it is quoted so
                                                        // paths with spaces stay one argument.
                                                        if (System.IO.File.Exists(strFollowFileCLIName))
                                                        {
                                                            strFollowFileCLIName = "\"" + strFollowFileCLIName + "\"";
                                                        } else {
                                                            strFollowFileCLIName =  "\"" + m_strInstallPath + @"Tasks\" + strFollowFileCLIName + "\"";
                                                        }

                                                        // Example: a command "follow.ps1 -ref $idjobext$"
                                                        // with reference "R1" gives
                                                        // "\"<install>Tasks\follow.ps1\" -ref R1" after the
                                                        // replacements below.
                                                        string strFollowFileArgs = strFollowFileCLIName + HashFollowFileCmd[strFollowFileCLIKey].ToString().Substring(intFollowIndex);
                                                        // The placeholders are plain text replacements.
                                                        // Every occurrence is substituted, and a placeholder
                                                        // that is absent leaves the text unchanged.
                                                        strFollowFileArgs = strFollowFileArgs.Replace("$idjobext$",strActionExitCode);
                                                        strFollowFileArgs = strFollowFileArgs.Replace("$workgroup$",m_strWebWorkgroup);
                                                        strFollowFileArgs = strFollowFileArgs.Replace("$user$",m_strWebUser);

                                                        // Only in this flow mode does the script also get a
                                                        // service base URL, built from the database name and
                                                        // the mode's XML configuration.
                                                        if (PayFlowMode == "CLOUDPARTNER") {

                                                            // Cloud Partner case
                                                            Regex r;
                                                            // The pattern comes from the cloudpartner rule's
                                                            // db/base_scs_sxa node. Its first capture group is
                                                            // taken as the schema name.
                                                            r = new Regex(m_objNavXmlModeConfigFile.SelectSingleNode(@"//rules/rule[@type = 'cloudpartner']/db/base_scs_sxa").Value);
                                                            // The match is run against the connection's "Initial
                                                            // Catalog" property, that is, the database name the
                                                            // connection was opened on.
                                                            Match m = r.Match((string)objApiConnection.Properties["Initial Catalog"].Value);
                                                            string strCPSchemaName = "";
                                                            if (m.Success)
                                                            {
                                                                strCPSchemaName = m.Groups[1].Value;
                                                            } else {
                                                                if (Debug) {
                                                                    Console.WriteLine("Your schema name Is Not correct [" + (string)objApiConnection.Properties["Current Catalog"].Value + "].");
                                                                }
                                                                // A catalog name that does not match the pattern
                                                                // stops the whole request. It is caught below and
                                                                // returned as error 12.
                                                                throw new Exception("Your schema name Is Not correct.");
                                                            }

                                                            // "%CP%" in the configured URL is replaced by the
                                                            // captured schema name. The result then replaces
                                                            // $baseurl_of_srp_service$ in the script arguments.
                                                            string strCPBaseUrl = m_objNavXmlModeConfigFile.SelectSingleNode(@"//rules/rule[@type = 'cloudpartner']/restsrvc/url").Value;
                                                            strCPBaseUrl  = strCPBaseUrl.Replace("%CP%", strCPSchemaName);

                                                            strFollowFileArgs = strFollowFileArgs.Replace("$baseurl_of_srp_service$", strCPBaseUrl);

                                                        }
                                                        // Cloud Partner case

                                                        strActionExit = m_RunPowershellScript(strFollowFileArgs).Trim();

                                                        // An empty script output and the literal "NO ACTION"
                                                        // both count as success. Any other trimmed output is
                                                        // used unchanged as the file's status label.
                                                        if (String.IsNullOrWhiteSpace(strActionExit) || String.Compare(strActionExit.Trim(), "NO ACTION") == 0)
                                                        {
                                                            strActionExit = "ExitPostGenerationSuccess";
                                                        }

                                                    }
                                                    
                                                }
                                        } 
                                        else if ((int)objRecordSet["FILESTATUS"] == 50009)
                                        {
                                            // Mapped straight to the error label without any
                                            // script call.
                                            strActionExit = "ExitPostGenerationError";
                                        }

                                        // Placeholder order differs from the JSON order: {4} is
                                        // the status label, {5} the encoded FILEERROR (or empty)
                                        // and {3} the closing brace. Example:
                                        // {"idfic":"12","statusfic":"FileGenerated","status_datefic":"...","exiterr":""}.
                                        // Entries after the first are prefixed with a comma.
                                        swFile.Write("{0}\"idfic\":\"{1}\",\"statusfic\":\"{4}\",\"status_datefic\":\"{2}\",\"exiterr\":\"{5}\"{3}",
                                                            bolRecordWrittem ? ",{" : "{",
                                                            objRecordSet["IDFIC"],
                                                            objRecordSet["RECDATE"],
                                                            "}",
                                                            strActionExit,
                                                            (!DBNull.Value.Equals(objRecordSet["FILEERROR"])) ? HttpUtility.JavaScriptStringEncode((string)objRecordSet["FILEERROR"]) : ""
                                                            );

                                        // Set only after the first entry is written, so the header
                                        // and the missing leading comma apply to that entry alone.
                                        if (!bolRecordWrittem)
                                        {
                                            bolRecordWrittem = true;
                                        }
                                        
                                        objRecordSet.MoveNext();
                                    }

                                    objRecordSet.Close();
                                    objRecordSet = null;

                                    // Closes file_list only if it was opened, which keeps the
                                    // brackets balanced.
                                    if (bolRecordWrittem) 
                                    {
                                        swFile.Write("]");
                                    }

                                    // Tracks whether remittance_list was opened, for its commas,
                                    // its closing bracket and the comma before trn_list.
                                    bool bolRemittanceWrittem = false;
                                    string strRemittanceStatus = "";

                                    // When files exist, the query also joins DTSPAYCORRID to get
                                    // each remittance's file id. Without files, IDFIC is not
                                    // selected at all, so it must not be read below.
                                    if (bolRecordWrittem) {                                    
                                        strBatchSQL = "SELECT DTSPAYCORRID.IDFIC,DTSPAYREMISE.IDREMISE,DTSPAYREMISE.LIB_REMISE,DTSPAYREMISE.STATUS,max(DTSPAYSTATUS_REMISE.STATUS_DATE) AS STATUS_DATE FROM DTSPAYSTATUS_REMISE, DTSPAYREMISE LEFT OUTER JOIN DTSPAYCORRID ON DTSPAYREMISE.IDREMISE = DTSPAYCORRID.IDREMISE WHERE DTSPAYREMISE.IDREMISE = DTSPAYSTATUS_REMISE.IDREMISE AND DTSPAYREMISE.IDREMISE IN (SELECT IDREMISE FROM DTSPAYVIR WHERE VPNAME = ? AND IDBATCH IN (" + strBatchIds + ")) GROUP BY DTSPAYCORRID.IDFIC,DTSPAYREMISE.IDREMISE,DTSPAYREMISE.LIB_REMISE,DTSPAYREMISE.STATUS ORDER BY DTSPAYCORRID.IDFIC DESC";
                                    } else {
                                        strBatchSQL = "SELECT DTSPAYREMISE.IDREMISE,DTSPAYREMISE.LIB_REMISE,DTSPAYREMISE.STATUS,max(DTSPAYSTATUS_REMISE.STATUS_DATE) AS STATUS_DATE FROM DTSPAYREMISE,DTSPAYSTATUS_REMISE WHERE DTSPAYREMISE.IDREMISE = DTSPAYSTATUS_REMISE.IDREMISE AND DTSPAYREMISE.IDREMISE IN (SELECT IDREMISE FROM DTSPAYVIR WHERE VPNAME = ? AND IDBATCH IN (" + strBatchIds + ")) GROUP BY DTSPAYREMISE.IDREMISE,DTSPAYREMISE.STATUS,DTSPAYREMISE.LIB_REMISE";
                                    }
                                    objApiCommand.CommandText = strBatchSQL;
                                    objApiCommand.Parameters.Append(objApiCommand.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, intOriginSize, strOrigin));

                                    // The same origin and batch list select the remittances
                                    // through their transfers. STATUS_DATE is the latest of each
                                    // remittance's status rows.
                                    objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                                    objApiCommand.Parameters.Delete("VPNAME");
                                    while (!objRecordSet.EOF)
                                    {
                                        if (!bolRemittanceWrittem)
                                        {
                                            // A comma separates remittance_list from file_list
                                            // only when file_list was written.
                                            swFile.Write("{0}\"remittance_list\":[", (bolRecordWrittem) ? "," : "");
                                        }
                                        // Remittance status 5 maps to RmGenerated. Every other
                                        // value maps to RmPending.
                                        if ((int)objRecordSet["STATUS"] == 5) {
                                            strRemittanceStatus = "RmGenerated";
                                        } else {
                                            strRemittanceStatus = "RmPending";
                                        }

                                        // Remittance rows are always written. Without files,
                                        // the file id is written empty.
						                    swFile.Write("{0}\"idfic\":\"{1}\",\"idrm\":\"{2}\",\"refrm\":\"{3}\",\"statusrm\":\"{4}\",\"status_daterm\":\"{5}\"{6}",
                                                                                                                                            (!bolRemittanceWrittem) ? "{" : ",{",
                                                                                                                                            (bolRecordWrittem) ? objRecordSet["IDFIC"]: "",
                                                                                                                                            objRecordSet["IDREMISE"],
                                                                                                                                            objRecordSet["LIB_REMISE"],
                                                                                                                                            strRemittanceStatus,
								                                                                                            objRecordSet["STATUS_DATE"],
                                                                                                                                            "}"
                                                                                                                                            );
                                        // Set after the first entry, as for the file list.
                                        if (!bolRemittanceWrittem)
                                        {
                                            bolRemittanceWrittem = true;
                                        }
                                        
                                        objRecordSet.MoveNext();
                                    }

                                    objRecordSet.Close();
                                    objRecordSet = null;

                                    // Without remittance rows, no remittance_list key is written.
                                    if (bolRemittanceWrittem)
                                    {
                                        swFile.Write("]");
                                    }

                                    // Tracks whether trn_list has been opened. Unlike the other
                                    // lists, it is not closed after its own loop, because
                                    // control-error rows may still be appended to it.
                                    bool bolTrnWrittem = false;
                                    string strTrnStatus = "";                                    
                                    // As with remittances, the DTSPAYCORRID join and IDFIC column
                                    // are only present when files were listed. Rows are ordered by
                                    // file id, then remittance, both descending.
                                    if (bolRecordWrittem) {                                    
                                        strBatchSQL = "SELECT DTSPAYCORRID.IDFIC,DTSPAYVIR.IDREMISE,DTSPAYVIR.IDTRSVIR,DTSPAYVIR.REFERENCE,DTSPAYVIR.STATUS,DTSPAYVIR.STATUS_DATE FROM DTSPAYVIR LEFT OUTER JOIN DTSPAYCORRID ON DTSPAYVIR.IDTRSVIR = DTSPAYCORRID.IDTRSVIR WHERE DTSPAYVIR.VPNAME = ? AND DTSPAYVIR.IDBATCH in (" + strBatchIds + ") ORDER BY DTSPAYCORRID.IDFIC DESC, DTSPAYVIR.IDREMISE DESC";
                                    } else {
                                        strBatchSQL = "SELECT DTSPAYVIR.IDREMISE,DTSPAYVIR.IDTRSVIR,DTSPAYVIR.REFERENCE,DTSPAYVIR.STATUS,DTSPAYVIR.STATUS_DATE FROM DTSPAYVIR WHERE DTSPAYVIR.VPNAME = ? AND DTSPAYVIR.IDBATCH in (" + strBatchIds + ") ORDER BY DTSPAYVIR.IDREMISE DESC";
                                    }
                                    objApiCommand.CommandText = strBatchSQL;
                                    objApiCommand.Parameters.Append(objApiCommand.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, intOriginSize, strOrigin));

                                    objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                                    objApiCommand.Parameters.Delete("VPNAME");
                                    while (!objRecordSet.EOF)
                                    {
                                        if (!bolTrnWrittem)
                                        {
                                            // The comma is needed if either earlier list was
                                            // written, since either may be the previous key in the
                                            // object.
                                            swFile.Write("{0}\"trn_list\":[", (bolRecordWrittem || bolRemittanceWrittem) ? "," : "");
                                        }

                                        // Transfer status 8 maps to TrnGenerated, 6 to
                                        // TrnRemitted, and anything else to TrnPending.
                                        if ((int)objRecordSet["STATUS"] == 8) {
                                            strTrnStatus = "TrnGenerated";
                                        } else if ((int)objRecordSet["STATUS"] == 6) {
                                            strTrnStatus = "TrnRemitted";
                                        } else {
                                            strTrnStatus = "TrnPending";
                                        }
						
						        // IDFIC is read only when files exist, and NULL file ids,
						        // remittance ids and references become empty strings. References
						        // are JSON-escaped, but ids and dates are written as they are.
						        swFile.Write("{0}\"idfic\":\"{1}\",\"idrm\":\"{2}\",\"idtrn\":\"{3}\",\"reftrn\":\"{4}\",\"statustrn\":\"{5}\",\"status_datetrn\":\"{6}\"{7}",
								(!bolTrnWrittem) ? "{" : ",{",
								(bolRecordWrittem && !DBNull.Value.Equals(objRecordSet["IDFIC"])) ? objRecordSet["IDFIC"] : "",
								(!DBNull.Value.Equals(objRecordSet["IDREMISE"])) ? objRecordSet["IDREMISE"] : "",
								objRecordSet["IDTRSVIR"],
								(!DBNull.Value.Equals(objRecordSet["REFERENCE"])) ? HttpUtility.JavaScriptStringEncode(objRecordSet["REFERENCE"]) : "",
								strTrnStatus,
								objRecordSet["STATUS_DATE"],
                                "}");
                                        if (!bolTrnWrittem)
                                        {
                                            bolTrnWrittem = true;
                                        }
                                        
                                        objRecordSet.MoveNext();
                                    }

                                    objRecordSet.Close();
                                    objRecordSet = null;
				    
				                    // Receives the text that m_GetAppError returns for a
				                    // transfer's stored control error code.
				                    string strAppErrorLibelle = "";

                                    // Fetches temporary transfers that failed control. These are
                                    // added to trn_list as extra entries, not as a separate list.
                                    strBatchSQL = "SELECT DTSPAYVIR_TMP.IDTRSVIR,DTSPAYVIR_TMP.REFERENCE,DTSPAYVIR_TMP.STATUS_DATE,DTSPAYIMPXML.VIRTMPERROR FROM DTSPAYIMPXML,DTSPAYVIR_TMP WHERE DTSPAYVIR_TMP.VPNAME = ? AND DTSPAYIMPXML.IDTRSVIR = DTSPAYVIR_TMP.IDTRSVIR AND DTSPAYVIR_TMP.IDBATCH IN (" + strBatchIds + ") AND VIRTMPERROR IS NOT NULL";
                                    objApiCommand.CommandText = strBatchSQL;
                                    objApiCommand.Parameters.Append(objApiCommand.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, intOriginSize, strOrigin));
                                    objRecordSet = objApiCommand.Execute(out RecordsAffected, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                                    objApiCommand.Parameters.Delete("VPNAME");
                                    // If trn_list is already open, each error row is appended with
                                    // a leading comma and the list is closed afterwards. Otherwise
                                    // the else branch opens it first. This means trn_list is
                                    // present in every built report, even if it is empty.
                                    if (bolTrnWrittem) {
                                        while (!objRecordSet.EOF)
                                        {
                                            strAppErrorLibelle = m_GetAppError((!DBNull.Value.Equals(objRecordSet["VIRTMPERROR"])) ? objRecordSet["VIRTMPERROR"] : "");
                                            // Control-error rows have no file or remittance id.
                                            // Their temporary id is wrapped as "tmpid[<id>]" to
                                            // keep it apart from real transfer ids, and the error
                                            // text is JSON-escaped.
                                            swFile.Write("{0}\"idfic\":\"\",\"idrm\":\"\",\"idtrn\":\"tmpid[{1}]\",\"reftrn\":\"{2}\",\"statustrn\":\"TrnControlError\",\"status_datetrn\":\"{3}\",\"apperr\":\"{4}\"{5}",
                                                                                                            ",{",
                                                                                                            objRecordSet["IDTRSVIR"],
                                                                                                            (!DBNull.Value.Equals(objRecordSet["REFERENCE"])) ? HttpUtility.JavaScriptStringEncode(objRecordSet["REFERENCE"]) : "",
                                                                                                            objRecordSet["STATUS_DATE"],
                                                                                                            HttpUtility.JavaScriptStringEncode(strAppErrorLibelle),
                                                                                                            "}");
                                            objRecordSet.MoveNext();
                                        }
                                        // This is the only closing bracket for trn_list when
                                        // regular transfer rows were written.
                                        swFile.Write("]");

                                        objRecordSet.Close();
                                        objRecordSet = null;

                                    } else {

                                        // Opens trn_list even when no error rows follow, which
                                        // yields "trn_list":[] when there are no transfers at all.
                                        swFile.Write("{0}\"trn_list\":[", (bolRecordWrittem || bolRemittanceWrittem) ? "," : "");

                                        while (!objRecordSet.EOF)
                                        {
                                            strAppErrorLibelle = m_GetAppError((!DBNull.Value.Equals(objRecordSet["VIRTMPERROR"])) ? objRecordSet["VIRTMPERROR"] : "");
                                            // The first entry gets no leading comma. The flag is
                                            // set after it so later entries are comma-separated.
                                            swFile.Write("{0}\"idfic\":\"\",\"idrm\":\"\",\"idtrn\":\"tmpid[{1}]\",\"reftrn\":\"{2}\",\"statustrn\":\"TrnControlError\",\"status_datetrn\":\"{3}\",\"apperr\":\"{4}\"{5}",
                                                                                                            (!bolTrnWrittem) ? "{" : ",{",
                                                                                                            objRecordSet["IDTRSVIR"],
                                                                                                            (!DBNull.Value.Equals(objRecordSet["REFERENCE"])) ? HttpUtility.JavaScriptStringEncode(objRecordSet["REFERENCE"]) : "",
                                                                                                            objRecordSet["STATUS_DATE"],
                                                                                                            HttpUtility.JavaScriptStringEncode(strAppErrorLibelle),
                                                                                                            "}");
                                            if (!bolTrnWrittem)
                                            {
                                                bolTrnWrittem = true;
                                            }

                                            objRecordSet.MoveNext();
                                        }
                                        // Closes the list opened just above, whether or not any
                                        // rows were written into it.
                                        swFile.Write("]");

                                        objRecordSet.Close();
                                        objRecordSet = null;

                                    }
                                    
                                    // Closes the root object. A full report looks like
                                    // {"file_list":[...],"remittance_list":[...],"trn_list":[...]},
                                    // with the first two keys present only when they have entries.
                                    swFile.Write("}");
                                }

                                // The file is read only after the writer is disposed, so the JSON
                                // is complete. The message is reset to empty so that a successful
                                // report carries no status text.
                                ServiceRep.file = Convert.ToBase64String(JsonHelpers.Zip(System.IO.File.ReadAllText(strRTempFile)));
                                ServiceRep.message = "";
                            }

                            // Temp files are kept when debugging or when KeepTmpFile is set.
                            // Otherwise the file is deleted as soon as its content is in the
                            // response.
                            if (!Debug && !KeepTmpFile) {
                                if (System.IO.File.Exists(strRTempFile))
                                {
                                    System.IO.File.Delete(strRTempFile);
                                }
                            }

                        } else {
                            // No batch rows yet means the job has not produced batches. The caller
                            // is told it is in progress.
                            objRecordSet.Close();
                            objRecordSet = null;
                            //this process has not run
                            ServiceRep.message = "IN PROGRESS";
                            // Calls Set on the entry for the logged-in user's workgroup. A missing
                            // workgroup entry would throw and be reported as error 12.
                            ShutdownPayEventTask1[m_oLoggedUser.Workgroup].Set();
                        }

                    }

                } else {
                    // The recordset is closed here too, because the job query opened it even
                    // though it returned no rows.
                    objRecordSet.Close();
                    objRecordSet = null;
                    ServiceRep.error.number = 13;
                    ServiceRep.error.description = "IDJOB IS UNKNOWN.";
                }

                // Normal-path cleanup. On an exception these lines are skipped, and only the
                // connection is closed in the catch block.
                objApiCommand = null;
                objApiConnection.Close();
                objApiConnection = null;

            } catch (System.Exception e) {
		
                // Every failure inside the try, from SQL, the script, configuration or file IO, is
                // reported as number 12 with the exception message. The stack trace is only
                // printed in debug mode.
                ServiceRep.error.number = 12;
                ServiceRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("FollowBatch error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }

                // The connection is closed only if it actually reached the open state, because the
                // exception may come from Open itself.
                if (objApiConnection != null && objApiConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    objApiConnection.Close();
                }
            }
	
            if (strRTempFile != "" && System.IO.File.Exists(strRTempFile))
            {
                if (!Debug && !KeepTmpFile) {
                    System.IO.File.Delete(strRTempFile);
                }
            }

            // The same response object is returned on every path. Callers tell the outcomes apart
            // by error.number, by message ("IN PROGRESS" or empty) and by whether file is set.
            return ServiceRep;
        }
        #endregion FollowBatch Service
        #endregion FollowBatch methods

    }

}

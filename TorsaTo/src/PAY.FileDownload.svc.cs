/*
 * Serves three payment operations of the PAY service, with two static helpers that check path
 * segments and quote XPath strings. PayFileDownload reads a stored bank-file blob, unpacks it
 * through a temporary file and returns it re-zipped as Base64. SxaCodetrnIssuingagentbic and
 * FrpSessionConnInfo resolve payment codes through data links from the remote XDLO client, SQL
 * tables and XML mapping files under m_strInstallPath. FrpSessionConnInfo can also place an
 * uploaded file into a workgroup folder. Each operation checks a right on m_oLoggedUser before any
 * I/O, puts failures into the reply's error field instead of throwing, and closes its ADODB
 * connection in finally.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Xml.XPath;
using ADODB;
using DevTrends.WCFDataAnnotations;
using SELLATOR;
using remoteclient;
using SwaggerWcf.Attributes;
using UMAPILib;
using ZALDALIN;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Reads FILECONTENT for the requested file id and origin. When a row is found, it
        /// decompresses that content to a temporary file, reads it back as text, zips the text and
        /// returns the bytes as Base64 in file. If no row matches, file stays unset and no error
        /// number is written.
        /// </summary>
        public PayFileDownloadRep PayFileDownload(PayFileDownloadReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("PayFileDownload method has been called");

            Connection oConn = new ADODB.Connection();
            Command oCmd = new ADODB.Command();
            Recordset oRs = new ADODB.Recordset();
            object recordsAffected = Type.Missing;
            PayFileDownloadRep oDataRep = new PayFileDownloadRep();
            oDataRep.error = new Erreur();

            try
            {
                // The right is checked before the connection is opened. The right's constant is
                // also reused as the error number so the caller can tell which permission was
                // missing.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_FILETRACKING_DOWNLOAD_))
                {
                    oDataRep.error.number = _RIGHT_MON_FILETRACKING_DOWNLOAD_;
                    oDataRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oDataRep;
                }

                // Uses the logged-in user's own connection string, not an XDLO data link. -1 is
                // ADO's unspecified-options value.
                oConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;
                oCmd.CommandText = "SELECT FILECONTENT FROM DTSAFBANKFILE WHERE FILE_ID = ? AND VPNAME = ?";
                // String.Format("{0}", ...) turns a null fileid or origin into an empty string.
                // The value is still bound as a 255-character adChar parameter, and the two
                // parameters must follow the order of the ? markers.
                oCmd.Parameters.Append(oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 255, String.Format("{0}", p_oDataReq.fileid)));
                oCmd.Parameters.Append(oCmd.CreateParameter("VPNAME", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 255, String.Format("{0}", p_oDataReq.origin)));
                oRs = oCmd.Execute(out recordsAffected);
                // Removing the parameters after Execute leaves the command's parameter collection
                // empty again.
                oCmd.Parameters.Delete("FILE_ID");
                oCmd.Parameters.Delete("VPNAME");

                // Only the first matching row is read, even if more than one row shares the id and
                // origin.
                if (!oRs.EOF)
                {
                    // A NULL column becomes a null buffer instead of failing the byte[] cast.
                    byte[] buffer = (object)(oRs["FILECONTENT"]) == System.DBNull.Value ? null : (byte[])oRs["FILECONTENT"];
                    // Path.GetTempPath ends with a separator, so fileid "123" gives
                    // "<temp>\123_bankfile.in".
                    string strTmpPath = String.Concat(Path.GetTempPath(), p_oDataReq.fileid, "_bankfile.in");

                    LZMA.Decompress(buffer, strTmpPath);
                    // The decompressed file is read as text and then compressed again by
                    // JsonHelpers.Zip. The reply therefore carries zipped text, not the raw LZMA
                    // blob.
                    byte[] zippedFileBuffer = JsonHelpers.Zip(File.ReadAllText(strTmpPath));

                    oDataRep.file = Convert.ToBase64String(zippedFileBuffer);

                    File.Delete(strTmpPath);
                }
            }
            catch (Exception e)
            {
                // This operation reports the exception's HResult as the error number. The other
                // two operations use fixed codes instead.
                oDataRep.error.number = e.HResult;
                oDataRep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayFileDownload error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            finally
            {
                // Close is only called when the connection actually reached the open state,
                // because Open itself may be what failed.
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oConn.Close();
                }
            }

            return oDataRep;
        }

        /// <summary>
        /// Finds the transaction code and issuing-agent BIC for a payment job. It runs one query on
        /// the "NEXT" data link that reaches into the database named by the "CS" data link. Reply
        /// codes: 41 when no row is found, 40 on any exception.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public SxaCodetrnIssuingagentbicRep SxaCodetrnIssuingagentbic(SxaCodetrnIssuingagentbicReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("SxaCodetrnIssuingagentbic method has been called");

            SxaCodetrnIssuingagentbicRep oDataRep = new SxaCodetrnIssuingagentbicRep();
            oDataRep.error = new Erreur();

            Connection oConn = new ADODB.Connection();
            Command oCmd = new ADODB.Command();
            Recordset oRs = new ADODB.Recordset();
            object recordsAffected = Type.Missing;
            string strSQL;
            int iTransLevel = 0;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MASS_FOLLOWJOB_))
                {
                    oDataRep.error.number = _RIGHT_MASS_FOLLOWJOB_;
                    oDataRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oDataRep;
                }

                CDComXDLO l_oXDLOCom = new CDComXDLO();
                IXDLOCOM l_oXDLOCli;

                // Both data links are looked up in the logged user's workgroup. "NEXT" supplies
                // the connection the query runs on, and "CS" only supplies the catalog name used
                // to qualify the DTSPAY tables.
                l_oXDLOCli = l_oXDLOCom.GetRemoteXDLO();

                string l_strBCPConnect = l_oXDLOCli.GetDLGroups().Find(m_oLoggedUser.Workgroup).GetDataLinks().Find("NEXT").GetConnStrDBO();

                IDataLink l_oDL = l_oXDLOCli.GetDLGroups().Find(m_oLoggedUser.Workgroup).GetDataLinks().Find("CS");
                string l_strPrefixSCDB = l_oDL.InitCatalog;
                // The prefix depends on the provider, so the earlier plain InitCatalog value is
                // always replaced. For a catalog named SC, an Oracle provider gives "SC".DTSPAYVIR
                // and any other provider gives [SC].dbo.DTSPAYVIR.
                if (l_oDL.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
                {
                    l_strPrefixSCDB = "\"" + l_oDL.InitCatalog + "\"";
                }
                else
                {
                    l_strPrefixSCDB = "[" + l_oDL.InitCatalog + "].dbo";

                }

                // The XDLO session is closed here because every value needed from it has already
                // been read into local strings.
                l_oXDLOCli.CloseSession();

                // Both settings are made before Open. Read-uncommitted isolation is requested only
                // when the user's connection is not Oracle.
                oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
                if (!m_oLoggedUser.IsOracleConnection()) oConn.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted;
                oConn.Open(l_strBCPConnect, "", "", -1);
                oCmd.ActiveConnection = oConn;
                // BeginTrans returns the nesting level (1 for a first transaction), and finally
                // uses it to decide whether to roll back. Nothing here commits, so the transaction
                // ends in that rollback.
                iTransLevel = oConn.BeginTrans();
                

                // The subquery collects payment references from the job's file batches whose
                // profile has the requested form name. The outer query matches them against
                // CS_PAYTBASE general transaction numbers, and GROUP BY makes each code/BIC pair
                // appear once. ADO binds the ? markers by position, so parameters must be appended
                // as IDJOB, PROFORMNAME, IDSERVICEJOB, then the BIC filter. The BIC filter is
                // present only when the profile is not "AFB320RFT".
                strSQL = "select CS_TRNTP.CODE,CS_BLTF_SETUP.ISSUINGAGENTBIC from CS_PAYTBASE,CS_BNKBATCH,CS_TRNTP,CS_BLTF_SETUP where CS_PAYTBASE.GNRLTRNNUMBER IN (select REFERENCE from " + l_strPrefixSCDB + ".DTSPAYVIR," + l_strPrefixSCDB + ".DTSPAYORIFILE," + l_strPrefixSCDB + ".DTSPAYBATCH WHERE DTSPAYVIR.IDBATCH = DTSPAYBATCH.IDBATCH AND DTSPAYORIFILE.IDFILE = DTSPAYBATCH.IDFILE AND DTSPAYORIFILE.IDJOB = ? AND IDPROFIL IN (select IDPROFIL from " + l_strPrefixSCDB + ".DTSPAYPROFIL_PAY where PROFORMNAME = ?)) AND CS_PAYTBASE.BNKBATCH_ID = CS_BNKBATCH.BNKBATCH_ID AND CS_PAYTBASE.TRNTP_ID_GNRLTYPE = CS_TRNTP.TRNTP_ID AND CS_PAYTBASE.BLTF_SETUP_ID = CS_BLTF_SETUP.BLTF_SETUP_ID AND CS_BNKBATCH.IDSERVICEJOB = ? " + ((p_oDataReq.profilpay == "AFB320RFT")? "": "AND CS_BLTF_SETUP.ISSUINGAGENTBIC like ?") + " GROUP BY CS_TRNTP.CODE,CS_BLTF_SETUP.ISSUINGAGENTBIC";
                oCmd.CommandText = strSQL;
                oCmd.Parameters.Append(oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.payidjob));
                oCmd.Parameters.Append(oCmd.CreateParameter("PROFORMNAME", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.profilpay));
                // payidjob is bound twice: once as the file job id and once as the service job id
                // of the bank batch.
                oCmd.Parameters.Append(oCmd.CreateParameter("IDSERVICEJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.payidjob));
                // The BIC is a prefix match, so bicbank "ABCD" becomes "ABCD%". A null bicbank
                // becomes "%", which matches every BIC.
                if (p_oDataReq.profilpay != "AFB320RFT") oCmd.Parameters.Append(oCmd.CreateParameter("ISSUINGAGENTBIC", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, p_oDataReq.bicbank + "%"));
                oRs = oCmd.Execute(out recordsAffected);
                oCmd.Parameters.Delete("IDJOB");
                oCmd.Parameters.Delete("PROFORMNAME");
                oCmd.Parameters.Delete("IDSERVICEJOB");
                // This delete must follow the same condition as the append, or ADO would be asked
                // to delete a parameter that was never added.
                if (p_oDataReq.profilpay != "AFB320RFT") oCmd.Parameters.Delete("ISSUINGAGENTBIC");

                // With several code/BIC pairs, only the first row is returned, and there is no
                // ORDER BY to decide which one that is.
                if (!oRs.EOF)
                {
                    oDataRep.codetrn = oRs["CODE"];
                    oDataRep.issuingagentbic = oRs["ISSUINGAGENTBIC"];
                }
                else
                {
                    oDataRep.error.number = 41;
                    oDataRep.error.description = "NO SXA TRANSACTION CODE WAS FOUND FOR IDJOB : [" + p_oDataReq.payidjob + "]";
                }

                oRs.Close();
                oRs = null;
                
            }
            catch (Exception e)
            {
                oDataRep.error.number = 40;
                oDataRep.error.description = e.Message;

                if (Debug) Console.WriteLine("SxaCodetrnIssuingagentbic error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            finally
            {
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    // A rollback happens only if BeginTrans ran, which is when iTransLevel holds a
                    // nonzero level.
                    if (iTransLevel != 0) oConn.RollbackTrans();
                    oConn.Close();

                }
            }

            return oDataRep;
        }

        /// <summary>
        /// Resolves the FRP session and connection codes in one of three ways: parsed from parties,
        /// looked up in an XML mapping file, or read from SES_CONNEXION. When send is "AF" and both
        /// codes were found, it also copies the uploaded file into the workflow folder of the
        /// federated workgroup. Errors 44 to 47 report lookup failures, and 43 reports any
        /// exception.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public FrpSessionConnInfoRep FrpSessionConnInfo(FrpSessionConnInfoReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("FrpSessionConnInfo method has been called");

            XPathNavigator xPathNavigator = null;

            FrpSessionConnInfoRep oDataRep = new FrpSessionConnInfoRep();
            oDataRep.error = new Erreur();

            Connection oConn = new ADODB.Connection();
            Command oCmd = new ADODB.Command();
            Recordset oRs = new ADODB.Recordset();
            string strBCPConnect;
            object recordsAffected = Type.Missing;
            string strSQL;
            string l_strPathTmpUnzip = "";

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MASS_FOLLOWJOB_))
                {
                    oDataRep.error.number = _RIGHT_MASS_FOLLOWJOB_;
                    oDataRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oDataRep;
                }

                // parties must look like "[S01][C02]". IndexOf("]") = 4 gives Substring(1, 3) =
                // "S01". LastIndexOf("[") = 5 gives Substring(6, 10 - 5 - 2) = "C02". A value
                // without brackets makes Substring throw, which is reported as error 43.
                if (p_oDataReq.codetrn == "NOT_USED" && p_oDataReq.issuingagentbic == "NOT_USED" && p_oDataReq.send == "AF")
                {
                    oDataRep.sessioncode = p_oDataReq.parties.Substring(1, p_oDataReq.parties.IndexOf("]") - 1);
                    int iLastBracketPos = p_oDataReq.parties.LastIndexOf("[");
                    oDataRep.connectioncode = p_oDataReq.parties.Substring(iLastBracketPos + 1, p_oDataReq.parties.Length - iLastBracketPos - 2);
                }
                else if (String.Compare(PayFindingMode, "MANUAL") == 0)
                {
                    XPathNavigator navigator = null;

                    // An empty parties value selects the file keyed by code and BIC; otherwise the
                    // file also keyed by parties is used. The same test later chooses the matching
                    // XPath and error text.
                    if (String.IsNullOrWhiteSpace(p_oDataReq.parties))
                    {
                        XPathDocument pathDocument = new XPathDocument(m_strInstallPath + @"\Tasks\SendToFrpSignUsingTrnCode.xml");
                        xPathNavigator = pathDocument.CreateNavigator();
                    }
                    else
                    {
                        XPathDocument pathDocument = new XPathDocument(m_strInstallPath + @"\Tasks\SendToFrpSignUsingTrnCodeAndParties.xml");
                        xPathNavigator = pathDocument.CreateNavigator();
                    }

                    if (String.IsNullOrWhiteSpace(p_oDataReq.parties))
                    {
                        // Every value is wrapped by XPathLiteral, so quotes inside codetrn,
                        // parties or BIC cannot break the XPath expression.
                        navigator = xPathNavigator.SelectSingleNode("/sesconn/item[@codetrn = " + XPathLiteral(p_oDataReq.codetrn) + " and @issuingagentbic = " + XPathLiteral(p_oDataReq.issuingagentbic) + "]");
                    }
                    else
                    {
                        navigator = xPathNavigator.SelectSingleNode("/sesconn/item[@codetrn = " + XPathLiteral(p_oDataReq.codetrn) + " and @parties = " + XPathLiteral(p_oDataReq.parties) + " and @issuingagentbic = " + XPathLiteral(p_oDataReq.issuingagentbic) + "]");
                    }

                    if (navigator != null)
                    {
                        // If a matched item lacks a codeses or codeconn child, SelectSingleNode
                        // returns null and .Value throws, which ends as error 43.
                        oDataRep.sessioncode = navigator.SelectSingleNode("codeses").Value;
                        oDataRep.connectioncode = navigator.SelectSingleNode("codeconn").Value;
                    }
                    else
                    {
                        oDataRep.error.number = 46;
                        if (String.IsNullOrWhiteSpace(p_oDataReq.parties))
                        {
                            oDataRep.error.description = "NO CORRESPONDENCE (SESSION CODE,CONNEXION CODE) WAS FOUND IN SendToFrpSignUsingTrnCode.xml FILE FOR CLIENT : [" + (string.IsNullOrEmpty(p_oDataReq.codetrn) ? "" : p_oDataReq.codetrn) + "][" + (string.IsNullOrEmpty(p_oDataReq.issuingagentbic) ? "" : p_oDataReq.issuingagentbic) + "].(In this please fill SendToFrpSignUsingTrnCode.xml file)";
                        }
                        else
                        {
                            oDataRep.error.description = "NO CORRESPONDENCE (SESSION CODE,CONNEXION CODE) WAS FOUND IN SendToFrpSignUsingTrnCodeAndParties.xml FILE FOR CLIENT : [" + (string.IsNullOrEmpty(p_oDataReq.codetrn) ? "" : p_oDataReq.codetrn) + "][" + (string.IsNullOrEmpty(p_oDataReq.parties) ? "" : p_oDataReq.parties) + "][" + (string.IsNullOrEmpty(p_oDataReq.issuingagentbic) ? "" : p_oDataReq.issuingagentbic) + "].(In this please fill SendToFrpSignUsingTrnCodeAndParties.xml file)";
                        }
                    }
                }
                else
                {
                    CDComXDLO l_oXDLOCom = new CDComXDLO();
                    IXDLOCOM l_oXDLOCli;
                    l_oXDLOCli = l_oXDLOCom.GetRemoteXDLO();
                    // Outside MANUAL mode, the codes come from SES_CONNEXION on the workgroup's
                    // "BCP" data link. The transaction code is used as the client code and bound
                    // as an 8-character adChar.
                    strBCPConnect = l_oXDLOCli.GetDLGroups().Find(m_oLoggedUser.Workgroup).GetDataLinks().Find("BCP").GetConnStrDBO();
                    l_oXDLOCli.CloseSession();

                    oConn.Open(strBCPConnect, "", "", -1);
                    oCmd.ActiveConnection = oConn;

                    int iCountRecords = 0;
                    strSQL = "select CODSESSION, CODCONNEXION from SES_CONNEXION WHERE CODCLIENT = ?";
                    oCmd.CommandText = strSQL;
                    oCmd.Parameters.Append(oCmd.CreateParameter("CODCLIENT", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 8, p_oDataReq.codetrn));
                    oRs = oCmd.Execute(out recordsAffected);
                    oCmd.Parameters.Delete("CODCLIENT");

                    // Rows are counted by walking the recordset. More than one session/connection
                    // pair for a client is ambiguous, so the XML file is used to pick one, and
                    // error 45 is returned if it has no entry.
                    while (!oRs.EOF)
                    {
                        iCountRecords++;
                        oRs.MoveNext();
                    }
                    oRs.Close();
                    oRs = null;

                    if (iCountRecords > 1)
                    {
                        XPathDocument pathDocument = new XPathDocument(m_strInstallPath + @"\Tasks\SendToFrpSignUsingTrnCode.xml");
                        xPathNavigator = pathDocument.CreateNavigator();

                        XPathNavigator navigator = xPathNavigator.SelectSingleNode("/sesconn/item[@codetrn = " + XPathLiteral(p_oDataReq.codetrn) + " and @issuingagentbic = " + XPathLiteral(p_oDataReq.issuingagentbic) + "]");
                        if (navigator != null)
                        {
                            oDataRep.sessioncode = navigator.SelectSingleNode("codeses").Value;
                            oDataRep.connectioncode = navigator.SelectSingleNode("codeconn").Value;
                        }
                        else
                        {
                            oDataRep.error.number = 45;
                            oDataRep.error.description = "MORE THAN ONE (SESSION CODE,CONNEXION CODE) WAS FOUND FOR CLIENT : [" + p_oDataReq.codetrn + "].(In this please fill SendToFrpSignUsingTrnCode.xml file)";
                        }
                    }
                    else
                    {
                        // With zero or one row, the same query is run again and its first row is
                        // read. Trim removes the padding of the fixed-width columns.
                        strSQL = "select CODSESSION, CODCONNEXION from SES_CONNEXION WHERE CODCLIENT = ?";
                        oCmd.CommandText = strSQL;
                        oCmd.Parameters.Append(oCmd.CreateParameter("CODCLIENT", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 8, p_oDataReq.codetrn));
                        oRs = oCmd.Execute(out recordsAffected);
                        oCmd.Parameters.Delete("CODCLIENT");

                        if (!oRs.EOF)
                        {
                            oDataRep.sessioncode = ((string)oRs["CODSESSION"]).Trim();
                            oDataRep.connectioncode = ((string)oRs["CODCONNEXION"]).Trim();
                        }
                        else
                        {
                            oDataRep.error.number = 44;
                            oDataRep.error.description = "NO FRP (SESSION CODE,CONNEXION CODE) WAS FOUND FOR CLIENT : [" + p_oDataReq.codetrn + "]";
                        }

                        oRs.Close();
                        oRs = null;

                    }
                }

                // This step runs after whichever branch filled the codes, but only when send is
                // "AF" and both codes are non-blank.
                if (p_oDataReq.send == "AF" && !string.IsNullOrWhiteSpace(oDataRep.sessioncode) && !string.IsNullOrWhiteSpace(oDataRep.connectioncode))
                {
                    string l_strAFBaseFolder = "";
                    // The BCP connection is closed so the same Connection object can be reopened
                    // on the federated workgroup's "CS" link.
                    if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                    {
                        oConn.Close();
                    }

                    CDComXDLO l_oXDLOCom = new CDComXDLO();
                    IXDLOCOM l_oXDLOCli;
                    l_oXDLOCli = l_oXDLOCom.GetRemoteXDLO();
                    string l_strSCConnect = l_oXDLOCli.GetDLGroups().Find(p_oDataReq.federatewkgrp).GetDataLinks().Find("CS").GetConnStrDBO();

                    oConn.Open(l_strSCConnect, "", "", -1);
                    oCmd.ActiveConnection = oConn;

                    strSQL = @"SELECT BASEFOLDER,FMTFORMAT FROM DTSPAYWORKFLOW WHERE CODSESSION = ? AND CODCONNEXION = ?";
                    oCmd.CommandText = strSQL;
                    oCmd.Parameters.Append(oCmd.CreateParameter("CODSESSION", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 255, oDataRep.sessioncode));
                    oCmd.Parameters.Append(oCmd.CreateParameter("CODCONNEXION", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 255, oDataRep.connectioncode));

                    oRs = oCmd.Execute(out recordsAffected);
                    oCmd.Parameters.Delete("CODSESSION");
                    oCmd.Parameters.Delete("CODCONNEXION");
                    if (!oRs.EOF)
                    {
                        // The target subfolder is BASEFOLDER followed by FMTFORMAT, so "PAY" and
                        // "XML" give "PAY\XML". Only the first workflow row is used.
                        l_strAFBaseFolder = ((string)oRs["BASEFOLDER"]) + "\\" + ((string)oRs["FMTFORMAT"]);
                    }
                    oRs.Close();
                    oRs = null;

                    if (Debug) Console.WriteLine("AFBASEFOLDER[" + l_strAFBaseFolder + "]");

                    if (String.IsNullOrWhiteSpace(l_strAFBaseFolder))
                    {
                        oDataRep.error.number = 47;
                        oDataRep.error.description = "AFBASEFOLDER EMPTY";
                    }
                    else
                    {
                        XPathNavigator lxPathNavigatorTmp = null;
                        string l_strServiceFolder = "";

                        XPathDocument l_oDocSC = new XPathDocument(m_strInstallPath + @"\Sage.SCDTSServer.Service.exe.config");
                        XPathNavigator l_xPathNavigator = l_oDocSC.CreateNavigator();
                        // The root folder is the afbkfileroot value from the service's config
                        // file. If that key is missing, the root stays empty and the resulting
                        // paths start with a backslash.
                        lxPathNavigatorTmp = l_xPathNavigator.SelectSingleNode("/configuration/ApplicationSettings/add[@key = 'afbkfileroot']/@value");
                        if (lxPathNavigatorTmp != null)
                        {
                            l_strServiceFolder = lxPathNavigatorTmp.Value;
                        }
                        if (Debug) Console.WriteLine("AFROOTDIR[" + l_strServiceFolder + "]");

                        // Both request values become parts of file paths, so they are checked
                        // first. The workgroup must be a single non-empty name other than "." or
                        // "..", and payidjob may be null but must not contain invalid file-name
                        // characters. Either failure throws and is reported as error 43.
                        if (!IsSinglePathSegment(p_oDataReq.federatewkgrp))
                        {
                            throw new ArgumentException("Invalid federatewkgrp value.");
                        }
                        if (p_oDataReq.payidjob != null && p_oDataReq.payidjob.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                        {
                            throw new ArgumentException("Invalid payidjob value.");
                        }

                        // The reply's afdir is root\federatewkgrp\BASEFOLDER\FMTFORMAT, the same
                        // directory the file is copied into below.
                        oDataRep.afdir = l_strServiceFolder + "\\" + p_oDataReq.federatewkgrp + "\\" + l_strAFBaseFolder;

                        string l_strGuid = Guid.NewGuid().ToString().ToUpper();

                        // filedata is Base64 of zipped content. JsonHelpers.UnzipInFile writes it
                        // out and returns the file's path, which finally removes afterwards.
                        l_strPathTmpUnzip = JsonHelpers.UnzipInFile(Convert.FromBase64String(p_oDataReq.filedata), l_strGuid, "paytoaf");

                        // The copy keeps the unzipped file name prefixed with the job id in
                        // brackets, so job "J1" and file "x.txt" give "[J1]x.txt". File.Copy does
                        // not overwrite, so an existing file with that name throws and is reported
                        // as error 43.
                        System.IO.File.Copy(l_strPathTmpUnzip, l_strServiceFolder + "\\" + p_oDataReq.federatewkgrp + "\\" + l_strAFBaseFolder + @"\[" + p_oDataReq.payidjob + @"]" + Path.GetFileName(l_strPathTmpUnzip));
                        
                    }
                }

            }
            catch (Exception e)
            {
                // Any codes or afdir already set before the exception stay in the reply next to
                // error 43.
                oDataRep.error.number = 43;
                oDataRep.error.description = e.Message;

                if (Debug) Console.WriteLine("FrpSessionConnInfo error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            finally
            {
                // The temporary unzipped file is removed only when Debug is off; in Debug it
                // remains on disk.
                if (!Debug && l_strPathTmpUnzip != "" && File.Exists(l_strPathTmpUnzip)) File.Delete(l_strPathTmpUnzip);

                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oConn.Close();
                }
            }

            return oDataRep;
        }

        /// <summary>
        /// Accepts a value only if it can name exactly one directory entry.
        /// Path.GetInvalidFileNameChars includes the directory separator, so values such as "a\b"
        /// or "../x" are rejected.
        /// </summary>
        private static bool IsSinglePathSegment(string p_strSegment)
        {
            return !string.IsNullOrEmpty(p_strSegment)
                && p_strSegment != "."
                && p_strSegment != ".."
                && p_strSegment.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
        }

        /// <summary>
        /// XPath 1.0 string literals have no escape character. The value is wrapped in single
        /// quotes if it has no apostrophe, otherwise in double quotes if it has no double quote,
        /// otherwise it is split into a concat call. For example, a'b"c becomes
        /// concat('a',"'",'b"c'), and null becomes ''.
        /// </summary>
        private static string XPathLiteral(string p_strValue)
        {
            if (p_strValue == null) p_strValue = "";
            if (p_strValue.IndexOf('\'') < 0) return "'" + p_strValue + "'";
            if (p_strValue.IndexOf('"') < 0) return "\"" + p_strValue + "\"";
            return "concat('" + p_strValue.Replace("'", "',\"'\",'") + "')";
        }
    }
}

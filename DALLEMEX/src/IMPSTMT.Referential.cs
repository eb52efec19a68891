/*
 * Adds banks and account owners to the DTSPAYPARTIES and DTSPAYAGENCE referential tables when they
 * are missing, and reads the state of a statement job from DTSSTMTJOB. The two referential methods
 * share a command supplied by the caller. For each row they run a parameterized SELECT COUNT(*),
 * insert only when the count is zero, and then delete the parameters they appended so the next
 * statement starts with none of them. m_ManageReferential first settles the owner and BIC, then
 * does the same bank steps as m_ManageReferentialSts and also adds the owner party. FollowJob
 * opens its own connection and turns the job's status into one of three output strings.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Web;
using UMAPILib;
using System.Text;
using System.Xml.XPath;
using Newtonsoft.Json.Linq;


namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Makes sure the bank of a BIC exists as a type 1 party in DTSPAYPARTIES and as an agency
        /// in DTSPAYAGENCE. The command must already have an active connection. Every parameter
        /// appended here is deleted after its statement, so the positional ? markers of the next
        /// statement line up only with its own parameters. Existing rows are left unchanged.
        /// </summary>
        private void m_ManageReferentialSts(string p_strBkBic,
                                            ref ADODB.Command p_oCmd)
        {
            StringBuilder oSql = new StringBuilder(256);
            ADODB.Recordset oRs = null;
            Object oRecords = Type.Missing;
            string sAction = "";

            sAction = "";

            // The party key is the first 8 characters of the BIC, so "ABCDFRPPXYZ" becomes
            // "ABCDFRPP". A BIC of 8 characters or fewer is used unchanged, and a null BIC throws
            // here.
            string sBicBank = p_strBkBic.Length > 8 ? p_strBkBic.Substring(0, 8) : p_strBkBic;

            // 1. INSERT/UPDATE THE BIC BAC IN DTSPAYPARTIES
            oSql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 1");
            p_oCmd.CommandText = oSql.ToString();
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, sBicBank));
            oRs = p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
            oSql.Clear();
            p_oCmd.Parameters.Delete("VPNAME");
            // Any positive count means the party exists. sAction is only a flag that skips the
            // insert; no UPDATE statement is ever issued.
            if ((int)oRs["CNT"] > 0)
                sAction = "UPDATE"; // exist , do nothing
            oRs.Close();
            oRs = null;

            // VPNAME and IDBIC both get the 8-character bank code. The other columns are fixed
            // constants, with '$SYSTEM$' as the acting user.
            if (string.IsNullOrEmpty(sAction))
            {
                // insert bic bank
                oSql.Append("INSERT INTO DTSPAYPARTIES(VPNAME,IDBIC,TYPE_PARTENAIRE,AS_TRANSITION,IS_CP,ACTIONUSER,NONRESIDENT,TYPE_AUTRE_IDENT,EMET_INTERCHANGE) VALUES (?,?,1,0,0,'$SYSTEM$',0,0,0)");
                p_oCmd.CommandText = oSql.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, sBicBank));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDBIC", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 11, sBicBank));
                p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                oSql.Remove(0, oSql.Length);
                p_oCmd.Parameters.Delete("VPNAME");
                p_oCmd.Parameters.Delete("IDBIC");
            }

            // 2. INSERT/UPDATE THE BIC BAC IN DTSPAYAGENCE
            sAction = "";
            // Agency codes are 11 characters. "ABCDFRPP" becomes "ABCDFRPPXXX", while
            // "ABCDFRPPXYZ" is kept whole. Codes of 9 or 10 characters are also kept as they are,
            // and any code of 8 characters or fewer gets "XXX" appended.
            string sAgencyCode = p_strBkBic.Length > 8 ? p_strBkBic : p_strBkBic + "XXX";
            oSql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYAGENCE WHERE CODEAGENCE = ?");
            p_oCmd.CommandText = oSql.ToString();
            // The DTSPAYAGENCE lookup is keyed on the full agency code, not on the 8-character
            // party key used above.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, sAgencyCode));
            oRs = p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
            oSql.Clear();
            p_oCmd.Parameters.Delete("CODEAGENCE");
            if ((int)oRs["CNT"] > 0)
                sAction = "UPDATE"; // exist , do nothing
            oRs.Close();
            oRs = null;

            if (string.IsNullOrEmpty(sAction))
            {
                //insert bic+gguu / yyyy / bic    
                oSql.Append(" INSERT INTO DTSPAYAGENCE (CODEAGENCE,LIBBANK,VPNAME_ORIGIN,VISIBILITY,IDBIC,CODEPAYS) VALUES (?,?,?,1,?,?)");
                p_oCmd.CommandText = oSql.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, sAgencyCode));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("LIBBANK", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, sBicBank));
                // The origin column takes this instance's Product value rather than anything
                // derived from the BIC.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME_ORIGIN", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDBIC", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 14, sAgencyCode));
                // The country code is characters 5 and 6 of the BIC, so "ABCDFRPP" gives "FR". A
                // BIC shorter than 6 characters stores an empty string.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEPAYS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_strBkBic.Length >= 6 ? p_strBkBic.Substring(4, 2) : ""));

                p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                oSql.Remove(0, oSql.Length);
                p_oCmd.Parameters.Delete("CODEAGENCE");
                p_oCmd.Parameters.Delete("LIBBANK");
                p_oCmd.Parameters.Delete("VPNAME_ORIGIN");
                p_oCmd.Parameters.Delete("IDBIC");
                p_oCmd.Parameters.Delete("CODEPAYS");
            }
        }
        /// <summary>
        /// Works out the account owner and bank BIC for a local account, then registers the owner
        /// as a type 2 party and the bank as a type 1 party and agency. The owner and BIC are
        /// passed by ref, so the caller gets back whatever values the lookups settled on. Any
        /// failure, including a missing owner or BIC, escapes as an exception.
        /// </summary>
        private void m_ManageReferential(ref string p_strAcctOwner,
                                         ref string p_strBkBic,
                                         string p_strLocalAcct,
                                         string p_strAcctCurr,
                                         ref ADODB.Command p_oCmd)
        {
            StringBuilder oSql = new StringBuilder(256);
            ADODB.Recordset oRs = null;
            Object oRecords = Type.Missing;
            string sAction = "";

            // 1. FILL FIELDS ACCOUNT OWNER AND BIC BANK
            if (!string.IsNullOrEmpty(m_strAcctOwner) && !string.IsNullOrEmpty(m_strBicBank))
            {
                // file values filled for all account in the file
                m_GetAcctownerAndBicBank(ref p_strAcctOwner, ref p_strBkBic, p_strLocalAcct, ref p_oCmd);
            }
            else
            {
                // when values not filled , do a try with search by local account
                if (p_strBkBic == "$TRANSCO$" || p_strAcctOwner == "$TRANSCO$")
                    m_GetBicAndAcctOwnerFromTranco(ref p_strAcctOwner, ref p_strBkBic, p_strLocalAcct, p_strAcctCurr, ref p_oCmd);
                // The error names the local account so the failing line can be found. The BIC is
                // checked first, so when both values are empty only the BIC error is raised.
                if (string.IsNullOrEmpty(p_strBkBic))
                    throw new Exception(string.Format("Bic bank was empty or transco not found for [{0}] ", p_strLocalAcct));
                if (string.IsNullOrEmpty(p_strAcctOwner))
                    throw new Exception(string.Format("Account owner was empty or transco not found for [{0}] ", p_strLocalAcct));
            }

            // 2. INSERT/UPDATE THE ACCOUNT OWNER IN DTSPAYPARTIES
            // ----------------------------------------------------
            oSql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 2");
            // The owner is looked up by VPNAME with TYPE_PARTENAIRE = 2. The same name can
            // therefore exist separately as a bank party of type 1.
            p_oCmd.CommandText = oSql.ToString();
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strAcctOwner));
            oRs = p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
            oSql.Clear();
            p_oCmd.Parameters.Delete("VPNAME");
            if ((int)oRs["CNT"] > 0)
                sAction = "UPDATE"; // exist , do nothing
            oRs.Close();
            oRs = null;

            if (string.IsNullOrEmpty(sAction))
            {
                // The owner name is stored in both VPNAME and NOM. The fixed columns match the
                // bank insert, apart from the type value 2.
                oSql.Append("INSERT INTO DTSPAYPARTIES(VPNAME,NOM,TYPE_PARTENAIRE,AS_TRANSITION,IS_CP,ACTIONUSER,NONRESIDENT,TYPE_AUTRE_IDENT,EMET_INTERCHANGE) VALUES (?,?,2,0,0,'$SYSTEM$',0,0,0)");
                p_oCmd.CommandText = oSql.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strAcctOwner));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("NOM", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strAcctOwner));
                p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                oSql.Remove(0, oSql.Length);
                p_oCmd.Parameters.Delete("VPNAME");
                p_oCmd.Parameters.Delete("NOM");
            }

            // 3. INSERT/UPDATE THE BIC BAC IN DTSPAYPARTIES
            // ---------------------------------------------
            sAction = "";

            // Steps 3 and 4 repeat m_ManageReferentialSts statement for statement, so any change
            // to the bank or agency rules must be made in both methods.
            string sBicBank = p_strBkBic.Length > 8 ? p_strBkBic.Substring(0, 8) : p_strBkBic;

            oSql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 1");
            p_oCmd.CommandText = oSql.ToString();
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, sBicBank));
            oRs = p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
            oSql.Clear();
            p_oCmd.Parameters.Delete("VPNAME");
            if ((int)oRs["CNT"] > 0)
                sAction = "UPDATE"; // exist , do nothing
            oRs.Close();
            oRs = null;

            if (string.IsNullOrEmpty(sAction))
            {
                // insert bic bank
                oSql.Append("INSERT INTO DTSPAYPARTIES(VPNAME,IDBIC,TYPE_PARTENAIRE,AS_TRANSITION,IS_CP,ACTIONUSER,NONRESIDENT,TYPE_AUTRE_IDENT,EMET_INTERCHANGE) VALUES (?,?,1,0,0,'$SYSTEM$',0,0,0)");
                p_oCmd.CommandText = oSql.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, sBicBank));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDBIC", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 11, sBicBank));
                p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                oSql.Remove(0, oSql.Length);
                p_oCmd.Parameters.Delete("VPNAME");
                p_oCmd.Parameters.Delete("IDBIC");
            }

            // 4. INSERT/UPDATE THE BIC BAC IN DTSPAYAGENCE
            // --------------------------------------------
            sAction = "";
            // This uses the same agency code rule as the earlier method, so an 8-character BIC is
            // stored with "XXX" appended.
            string sAgencyCode = p_strBkBic.Length > 8 ? p_strBkBic : p_strBkBic + "XXX";
            oSql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYAGENCE WHERE CODEAGENCE = ?");
            p_oCmd.CommandText = oSql.ToString();
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, sAgencyCode));
            oRs = p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
            oSql.Clear();
            p_oCmd.Parameters.Delete("CODEAGENCE");
            if ((int)oRs["CNT"] > 0)
                sAction = "UPDATE"; // exist , do nothing
            oRs.Close();
            oRs = null;

            if (string.IsNullOrEmpty(sAction))
            {
                //insert bic+gguu / yyyy / bic    
                oSql.Append(" INSERT INTO DTSPAYAGENCE (CODEAGENCE,LIBBANK,VPNAME_ORIGIN,VISIBILITY,IDBIC,CODEPAYS) VALUES (?,?,?,1,?,?)");
                p_oCmd.CommandText = oSql.ToString();
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, sAgencyCode));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("LIBBANK", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, sBicBank));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME_ORIGIN", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Product));
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDBIC", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 14, sAgencyCode));
                // This uses the same country code rule, characters 5 and 6 of the BIC, giving an
                // empty string when the BIC is shorter than 6 characters.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEPAYS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_strBkBic.Length >= 6 ? p_strBkBic.Substring(4, 2) : ""));

                p_oCmd.Execute(out oRecords, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                oSql.Remove(0, oSql.Length);
                p_oCmd.Parameters.Delete("CODEAGENCE");
                p_oCmd.Parameters.Delete("LIBBANK");
                p_oCmd.Parameters.Delete("VPNAME_ORIGIN");
                p_oCmd.Parameters.Delete("IDBIC");
                p_oCmd.Parameters.Delete("CODEPAYS");
            }
        }
        /// <summary>
        /// Reports the state of the job identified by p_strIdJob and p_strOrigin through the ref
        /// strings. Status 3 sets p_strErrMess to the stored error, status 2 sets p_strRptContent
        /// to the stored response, and any other status sets p_strMessage to "IN PROGRESS". A job
        /// that is not found sets p_strErrMess to "IDJOB IS UNKNOWN.". Only one output is written
        /// on each call, so the caller should clear them beforehand.
        /// </summary>
        public void FollowJob(string p_strIdJob,
                              string p_strOrigin,
                              ref string p_strRptContent,
                              ref string p_strMessage,
                              ref string p_strErrMess)
        {

            ADODB.Connection oCon = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            // This Recordset instance is replaced by the one Execute returns.
            ADODB.Recordset oRs = new ADODB.Recordset();
            object oRecords = Type.Missing;
            string sSql = "";

            try
            {
                // The connection string comes from DsnFi, and the user name and password are left
                // empty.
                oCon.Open(this.DsnFi, "", "", -1);
                oCmd.ActiveConnection = oCon;
                sSql = "SELECT JOBSTATUS,JOBERROR,RESPONSE FROM DTSSTMTJOB WHERE DTSSTMTJOB.IDJOB = ? AND DTSSTMTJOB.VPNAME = ?";
                oCmd.CommandText = sSql;
                oCmd.Parameters.Append(oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob));
                oCmd.Parameters.Append(oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strOrigin));


                oRs = oCmd.Execute(out oRecords);
                // The parameters are removed once the recordset is in hand, because the command is
                // used for only this one query.
                oCmd.Parameters.Delete("IDJOB");
                oCmd.Parameters.Delete("VPNAME");
                // Only the first matching row is read. If more than one row matches the id and
                // origin, the extra rows are ignored.
                if (!oRs.EOF)
                {
                    // A NULL JOBERROR becomes an empty string, so status 3 with no stored error
                    // gives an empty p_strErrMess.
                    string sErrMess = (!DBNull.Value.Equals(oRs["JOBERROR"]) ? oRs["JOBERROR"] : "");
                    switch ((int)oRs["JOBSTATUS"])
                    {
                        case 3:
                            p_strErrMess = sErrMess;
                            break;
                        case 2:
                            p_strRptContent = (string)oRs["RESPONSE"];
                            break;
                        default:
                            p_strMessage = "IN PROGRESS";
                            break;
                    }
                }
                else
                {
                    p_strErrMess = "IDJOB IS UNKNOWN.";
                }
                oRs.Close();
                oRs = null;
                oCmd = null;
                oCon.Close();
                oCon = null;
            }
            catch (Exception ex)
            {
                if (this.Debug)
                {
                    Console.WriteLine(string.Format("FollowJob error : HResult = [{0}] ,Message = [{1}], StackTrace = [{2}]",
                                        ex.HResult,
                                        ex.Message,
                                        ex.StackTrace
                                    ));
                }
                // The connection is closed only when it was opened before the failure. The
                // recordset is not closed on this path.
                if (oCon != null && oCon.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    oCon.Close();
                // Only the original message is carried into the new exception. The HResult and
                // stack trace are printed only when Debug is set.
                throw new Exception(ex.Message);
            }
        }
    }
}

/*
 * Builds SQL fragments that limit which accounts, bank BICs, companies and origins the logged-in
 * user may see, then uses them in ADODB queries that list party names and payment groups. The
 * constructor picks one of two modes. The "SELFWORKING" profile builds NOT IN exclusions from the
 * user's profile codes. Any other profile must match a model in the widget XML, whose
 * base64-encoded SQL is decoded and has its placeholders filled in. The fragments are kept in
 * fields that m_GetConstraintType and AdditionalList read later. Each list method opens its own
 * connection from the user's ActiveConnection and closes it before returning or rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Reflection;
using System.Web;
using System.Xml.XPath;
using System.Xml.Xsl;
using UMAPILib;
using ADODB;
using Newtonsoft.Json;
using DTSCOMMONPAY.SERVEROBRLib;
namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        public string DsnFi;
        public bool Debug = false;
        /// <summary>
        /// Stays true for the SELFWORKING profile and is set to false in widget mode;
        /// AdditionalList reads it to choose how to build its query.
        /// </summary>
        bool m_bSelfWorking = true;
        /// <summary>
        /// Each rights field holds a condition such as " IN (...) " or " NOT IN (...) " that is
        /// meant to follow a column name in a WHERE clause.
        /// </summary>
        string m_strCpteRights = "";
        string m_strCpteDesc = "";
        string m_strBankDesc = "";
        string m_strBankBicRights = "";
        string m_strCompanyRights = "";
        string m_strOriginRights = "";
        public INTRASTMT(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPIUser p_oLoggedUser)   
        {
            if (Debug) Console.WriteLine("Widgets BKINTRADAY is working with " + p_strWidgetProfile + " profile.");
            if (p_strWidgetProfile == "SELFWORKING")
            {
                // security requests
                string strProfileCodes = m_getProfilesList(p_oLoggedUser);
                // In self-working mode an account is allowed unless one of the user's profiles
                // lists it. For example, profiles A and B give " NOT IN (SELECT COMPTE ... IN
                // (N'A',N'B')) ".
                m_strCpteRights = String.Format(" NOT IN (SELECT COMPTE FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN ({0})) ", strProfileCodes);
                // The description query ends on the cast INPUT with no operator, so whoever uses
                // it must append the comparison.
                m_strCpteDesc = "SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES WHERE XC_TABLES.NOM = 'RIBs' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE AND CAST(XC_TRANSCO.INPUT AS NCHAR(50))";
                m_strBankDesc = "SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES WHERE XC_TABLES.NOM = 'BIC_DESC' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE AND XC_TRANSCO.INPUT";
                m_strBankBicRights = String.Format(" NOT IN (SELECT RTRIM(VPNAME) FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN ({0})) ", strProfileCodes);
                m_strCompanyRights = String.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ENTITY WHERE PROFILE_CODE IN ({0})) ", strProfileCodes);
                m_strOriginRights = String.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) ", strProfileCodes);
            }
            else
            {
                // security widgets
                m_bSelfWorking = false;
                // The profile name is placed directly inside the XPath predicate to pick the model
                // of widget BKINTRADAY whose m attribute equals it.
                XPathNavigator oWidgetModel = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKINTRADAY']/model[@m = '" + p_strWidgetProfile + "']");
                if (oWidgetModel != null)
                {
                    // The connection type chooses the ora or sql child node for the account, BIC
                    // and company SQL; the bank description has a single variant.
                    string strConnectionType = p_oLoggedUser.IsOracleConnection() ? "ora" : "sql";
                    // decode bas64 accounts scope
                    m_strCpteRights = String.Format(" IN ({0}) ", Encoding.UTF8.GetString(Convert.FromBase64String(oWidgetModel.SelectSingleNode("security/account/" + strConnectionType).Value.ToString())));
                    m_strCpteRights = m_strCpteRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    // $INITCATALOG$ is inserted as is, while the user code has its quotes doubled
                    // because $UMUSER$ is expected to sit inside a quoted literal.
                    m_strCpteRights = m_strCpteRights.Replace("$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));
                    // decode bas64 accounts description scope
                    m_strCpteDesc = Encoding.UTF8.GetString(Convert.FromBase64String(oWidgetModel.SelectSingleNode("security/accountdescription/" + strConnectionType).Value.ToString()));
                    // The account description gets only the catalog substitution: no IN wrapper
                    // and no user code.
                    m_strCpteDesc = m_strCpteDesc.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    // decode bas64 bank description scope
                    m_strBankDesc = Encoding.UTF8.GetString(Convert.FromBase64String(oWidgetModel.SelectSingleNode("security/bankdescription").Value.ToString()));
                    m_strBankDesc = m_strBankDesc.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    // decode bas64 bank BIC rights
                    m_strBankBicRights = String.Format(" IN ({0}) ", Encoding.UTF8.GetString(Convert.FromBase64String(oWidgetModel.SelectSingleNode("security/bankbic/" + strConnectionType).Value.ToString())));
                    m_strBankBicRights = m_strBankBicRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strBankBicRights = m_strBankBicRights.Replace("$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));
                    // decode bas64 company rights
                    m_strCompanyRights = String.Format(" IN ({0}) ", Encoding.UTF8.GetString(Convert.FromBase64String(oWidgetModel.SelectSingleNode("security/company/" + strConnectionType).Value.ToString())));
                    m_strCompanyRights = m_strCompanyRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCompanyRights = m_strCompanyRights.Replace("$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));
                    // origin constraint is set from the profile
                    m_strOriginRights = " IN ('" + m_EscapeSqlLiteral(p_strWidgetProfile) + "') ";
                }
                else
                {
                    // A profile with no matching model cannot get a rights scope, so construction
                    // fails.
                    throw new Exception("unknown widget model.");
                }
            }
        }
        #region private
        string m_CastTimeStampFieldToSQLDate(string p_field, bool p_bOracle)
        {
            // Both forms drop the time part: column DT becomes TRUNC(DT) on Oracle or CAST(DT AS
            // DATE) otherwise.
            return String.Format(p_bOracle ? "TRUNC({0})" : "CAST({0} AS DATE)", p_field);
        }
        /// <summary>
        /// Type 1 maps to bank BIC rights and 2 to company rights; every other value, including 0
        /// and negatives, falls back to origin rights.
        /// </summary>
        string m_GetConstraintType(int p_iType)
        {
            string strConstraintCol = "";
            switch (p_iType)
            {
                case 1: strConstraintCol = m_strBankBicRights; break;
                case 2: strConstraintCol = m_strCompanyRights; break;
                default: strConstraintCol = m_strOriginRights; break;
            }
            return strConstraintCol;
        }
        /// <summary>
        /// Builds the comma-separated list of N-prefixed Unicode literals used inside IN (...). For
        /// example, profiles A and B'C give N'A',N'B''C'.
        /// </summary>
        string m_getProfilesList(UMAPIUser p_oLoggedUser)
        {
            string strProfileCodes = "";
            int iUserCount = p_oLoggedUser.Profiles.Count;
            for (int iUser = 0; iUser < iUserCount; iUser++)
            {
                if (iUser != 0) strProfileCodes += ",";
                strProfileCodes = strProfileCodes + "N'" + m_EscapeSqlLiteral(p_oLoggedUser.Profiles[iUser].Code) + "'";
            }
            // With no profiles the result is N'', so the IN list is never empty, which would be
            // invalid SQL.
            if (iUserCount == 0) strProfileCodes = "N''";
            return strProfileCodes;
        }
        static string m_EscapeSqlLiteral(string p_value)
        {
            // Doubling single quotes lets the value sit inside a quoted SQL literal; null is
            // returned unchanged instead of calling Replace on it.
            return p_value == null ? null : p_value.Replace("'", "''");
        }
        #endregion
        #region public
        /// <summary>
        /// Returns the trimmed, non-null first-column values of a party or name query for the given
        /// type.
        /// </summary>
        public List<string> AdditionalList(UMAPIUser p_oLoggedUser, int p_iType)
        {
            List<string> oArray = new List<string>();
            ADODB.Connection oConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();
            try
            {
                // create connection
                oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCommand.ActiveConnection = oConnection;
                if (!m_bSelfWorking && (p_iType == 1 || p_iType == 2))
                {
                    // In widget mode the stored " IN (...) " text is unwrapped and run as the
                    // query itself. For example, " IN (SELECT X FROM T) " keeps the text between
                    // the first '(' and the last ')', giving "SELECT X FROM T".
                    string strSubQuery = m_GetConstraintType(p_iType);
                    int iFirstBracket = strSubQuery.IndexOf('(');
                    int iLastBracket = strSubQuery.LastIndexOf(')');
                    if (iFirstBracket != -1 || iLastBracket != -1)
                        oCommand.CommandText = " " + strSubQuery.Substring(iFirstBracket + 1, iLastBracket - iFirstBracket - 1) + " ";
                }
                else
                {
                    // Type 1 filters parties on IDBIC against the BIC rights. Other types filter
                    // on VPNAME against company rights or, for any type other than 2, origin
                    // rights.
                    if (p_iType == 1)
                        oCommand.CommandText = String.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND IDBIC {1} ORDER BY VPNAME ASC",
                        p_iType, m_GetConstraintType(p_iType));
                    else
                        oCommand.CommandText = String.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND VPNAME {1} ORDER BY VPNAME ASC",
                            p_iType, m_GetConstraintType(p_iType));
                }
                // fetch records
                object p_oRowAffected;
                oRs = oCommand.Execute(out p_oRowAffected, Type.Missing, -1);
                while (!oRs.EOF)
                {
                    // DBNull values are skipped so that Trim is only called on real values.
                    if (!System.DBNull.Value.Equals(oRs[0])) oArray.Add(oRs[0].Trim());
                    oRs.MoveNext();
                }
                // close connection
                oCommand = null;
                // The connection is closed explicitly on the success path; the catch block handles
                // the failure path.
                oConnection.Close();
                oConnection = null;
            }
            catch (Exception e)
            {
                // close connection
                if (oConnection != null)
                    if (oConnection.State == ((int)ADODB.ObjectStateEnum.adStateOpen))
                        oConnection.Close();
                // The connection is closed only if it is still open, and the exception then goes
                // on to the caller.
                throw e;
            }
            return oArray;
        }
        /// <summary>
        /// Returns type-0 groups with subtype 0, 1 or 2 that are public (GRPPUBLIC not 0) or owned
        /// by the user, as "name;subtype;public" strings such as "G1;1;0".
        /// </summary>
        public List<string> GroupList(UMAPIUser p_oLoggedUser)
        {
            List<string> oArray = new List<string>();
            ADODB.Connection oConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();
            try
            {
                // create connection
                oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCommand.ActiveConnection = oConnection;
                // groups
                oCommand.CommandText = String.Format("SELECT GRPNAME, GRPSUBTYPE, GRPPUBLIC FROM DTSGROUP WHERE GRPTYPE = 0 AND GRPSUBTYPE IN (0,1,2) AND (GRPPUBLIC <> 0 OR GRPOWNER = N'{0}') ORDER BY GRPPUBLIC ASC, GRPNAME ASC",
                    m_EscapeSqlLiteral(p_oLoggedUser.Code));
                // fetch records
                object oRowAffected;
                oRs = oCommand.Execute(out oRowAffected, Type.Missing, -1);
                while (!oRs.EOF)
                {
                    // set common payment parameter group
                    oArray.Add(String.Format("{0};{1};{2}", oRs["GRPNAME"].Trim(), (int)oRs["GRPSUBTYPE"], (int)oRs["GRPPUBLIC"]));
                    oRs.MoveNext();
                }
                // close connection
                oCommand = null;
                oConnection.Close();
                oConnection = null;
            }
            catch (Exception e)
            {
                // close connection
                if (oConnection != null)
                    if (oConnection.State == ((int)ADODB.ObjectStateEnum.adStateOpen))
                        oConnection.Close();
                throw e;
            }
            return oArray;
        }
        /// <summary>
        /// Finds the currency by exact, case-sensitive code match and returns its decimal count. A
        /// code not in the list yields 2; for example, "XYZ" absent from the list gives 2.
        /// </summary>
        static short m_GetCurrencynbDec(List<Ccy> l_lstCcy, string p_curr)
        {
            Ccy oCcy = l_lstCcy.Find(delegate (Ccy c) { return c.Code == p_curr; });
            return oCcy != null ? oCcy.NbDec : (short)2;
        }
        #endregion
    }
}

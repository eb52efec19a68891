/*
 * Builds SQL fragments that limit which accounts, bank BICs, companies and origins a logged-in
 * user may see. It also runs list queries over ADO connections opened from that user's connection
 * string. The constructor sets all restriction strings once. A SELFWORKING profile yields NOT IN
 * subqueries over the user's profile codes. Any other profile reads Base64-encoded,
 * database-specific SQL from the matching BKOPERATION model in the widget XML. AdditionalList and
 * GroupList each open their own connection, read the rows into a list of strings and close it,
 * using those stored fragments and m_bSelfWorking.
 */
using System;
using System.Collections.Generic;
using ADODB;
using DTSCOMMONPAY;
using DTSCOMMONPAY.SERVEROBRLib;
using UMAPILib;
using System.Xml.XPath;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        public string DsnFi;

        public bool Debug = false;
        /// <summary>
        /// Set by the constructor: true selects the NOT IN exclusion mode, false the widget-model
        /// IN mode. AdditionalList branches on it.
        /// </summary>
        private bool m_bSelfWorking = true;

        /// <summary>
        /// Restriction fragments, each an IN or NOT IN clause meant to follow a column name. They
        /// stay empty strings until the constructor fills them.
        /// </summary>
        private string m_strCpteRights;
        /// <summary>
        /// Account and bank description queries. In SELFWORKING mode they end at the compared
        /// column, with no operator or value.
        /// </summary>
        private string m_strCpteDesc;
        private string m_strBankDesc;
        private string m_strBankBicRights;
        private string m_strCompanyRights;
        private string m_strOriginRights;

        public OPESTMT(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPIUser p_oLoggedUser)
        {

            if (Debug) Console.WriteLine("Widgets BKOPERATION is working with " + p_strWidgetProfile + " profile.");

            m_strCpteRights = "";
            m_strCpteDesc = "";
            m_strBankDesc = "";
            m_strBankBicRights = "";
            m_strCompanyRights = "";
            m_strOriginRights = "";
            if (p_strWidgetProfile == "SELFWORKING")
            {
                String l_strProfilesCodeList = m_getProfilesList(p_oLoggedUser);
                // The profile list is a comma-separated set of N'...' literals, so the clause
                // excludes accounts linked to any of the user's profiles.
                m_strCpteRights = String.Format(" NOT IN (SELECT COMPTE FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN ({0})) ", l_strProfilesCodeList);
                m_strCpteDesc = @"SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES WHERE XC_TABLES.NOM = 'RIBs' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE AND CAST(XC_TRANSCO.INPUT AS NCHAR(50))";
                m_strBankDesc = @"SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES WHERE XC_TABLES.NOM = 'BIC_DESC' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE AND XC_TRANSCO.INPUT";
                m_strBankBicRights = String.Format(" NOT IN (SELECT RTRIM(VPNAME) FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN ({0})) ", l_strProfilesCodeList);
                m_strCompanyRights = String.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ENTITY WHERE PROFILE_CODE IN ({0})) ", l_strProfilesCodeList);
                m_strOriginRights = String.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) ", l_strProfilesCodeList);
                m_bSelfWorking = true;
            }
            else
            {
                m_bSelfWorking = false;
                // The model is picked by an m attribute equal to the profile name; when none
                // matches, the constructor throws.
                XPathNavigator n = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + p_strWidgetProfile + "']");
                if (n != null)
                {
                    // Account, bank BIC and company entries hold separate Oracle and SQL Server
                    // text, chosen by the user's connection type; bankdescription has a single
                    // version.
                    string type = p_oLoggedUser.IsOracleConnection() ? "ora" : "sql";
                    // Stored SQL is Base64-encoded UTF-8. After decoding, $INITCATALOG$ becomes
                    // the catalog name and $UMUSER$ the user code with quotes doubled.
                    m_strCpteRights = String.Format(" IN ({0}) ", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(n.SelectSingleNode("security/account/" + type).Value.ToString())));
                    m_strCpteRights = m_strCpteRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCpteRights = m_strCpteRights.Replace("$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));

                    m_strCpteDesc = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(n.SelectSingleNode("security/accountdescription/" + type).Value.ToString()));
                    m_strCpteDesc = m_strCpteDesc.Replace("$INITCATALOG$", p_strWidgetInitCatalog);

                    m_strBankDesc = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(n.SelectSingleNode("security/bankdescription").Value.ToString()));
                    m_strBankDesc = m_strBankDesc.Replace("$INITCATALOG$", p_strWidgetInitCatalog);

                    m_strBankBicRights = String.Format(" IN ({0}) ", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(n.SelectSingleNode("security/bankbic/" + type).Value.ToString())));
                    m_strBankBicRights = m_strBankBicRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strBankBicRights = m_strBankBicRights.Replace("$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));

                    m_strCompanyRights = String.Format(" IN ({0}) ", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(n.SelectSingleNode("security/company/" + type).Value.ToString())));
                    m_strCompanyRights = m_strCompanyRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCompanyRights = m_strCompanyRights.Replace("$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));

                    // Origin rights are the profile name itself, so a model named X allows only
                    // origin 'X'.
                    m_strOriginRights = " IN ('" + m_EscapeSqlLiteral(p_strWidgetProfile) + "') ";
                }
                else
                {
                    throw new Exception("unknown widget model.");
                }

            }
        }

        private static string m_EscapeSqlLiteral(string p_value)
        {
            // Doubles each single quote so the value fits inside '...' in SQL, e.g. a'b becomes
            // a''b; null is returned unchanged.
            return p_value == null ? p_value : p_value.Replace("'", "''");
        }

        private string m_CastTimeStampFieldToSQLDate(string p_field, bool p_bOracle)
        {
            // Drops the time part: field D gives TRUNC(D) on Oracle and CAST(D AS DATE) otherwise.
            return String.Format(p_bOracle ? "TRUNC({0})" : "CAST({0} AS DATE)", p_field);
        }

        private string m_GetConstraintType(int p_iType)
        {
            // Type 1 maps to bank BIC rights, 2 to company rights, and every other value to origin
            // rights.
            switch (p_iType)
            {
                case 1: return m_strBankBicRights;
                case 2: return m_strCompanyRights;
                default: return m_strOriginRights;
            }
        }

        private String m_getProfilesList(UMAPIUser p_oLoggedUser)
        {
            String l_strProfilesCodeList = "";
            int l_iProfilesCount = p_oLoggedUser.Profiles.Count;
            // Two profiles A and B give N'A',N'B'.
            for (int i = 0; i < l_iProfilesCount; i++)
            {
                if (i != 0) l_strProfilesCodeList = l_strProfilesCodeList + ",";
                l_strProfilesCodeList = l_strProfilesCodeList + "N'" + m_EscapeSqlLiteral(p_oLoggedUser.Profiles[i].Code) + "'";
            }
            // With no profiles the list becomes N'', so IN (...) still has one element and matches
            // no real code.
            if (l_iProfilesCount == 0) l_strProfilesCodeList = "N''";

            return l_strProfilesCodeList;
        }

        public List<String> AdditionalList(UMAPIUser p_oLoggedUser, int p_iType)
        {
            List<String> l_oLst = new List<String>();
            Connection con = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            try
            {
                con.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = con;
                // Outside SELFWORKING, bank and company lists come from the model's own SQL rather
                // than from DTSPAYPARTIES.
                if (!m_bSelfWorking && (p_iType == 1 || p_iType == 2))
                {
                    string constraint = m_GetConstraintType(p_iType);
                    // Takes the text between the first '(' and the last ')', which is the subquery
                    // inside the IN clause. For example, ' IN (SELECT X FROM T) ' runs as 'SELECT
                    // X FROM T'.
                    int lastPar = constraint.IndexOf('(');
                    int firstPar = constraint.LastIndexOf(')');
                    if (lastPar != -1 || firstPar != -1) cmd.CommandText = " " + constraint.Substring(lastPar + 1, firstPar - lastPar - 1) + " ";
                }
                else
                {
                    // Bank parties (type 1) are filtered on IDBIC and the others on VPNAME, each
                    // with the stored clause for its type.
                    if (p_iType == 1)
                        cmd.CommandText = String.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND IDBIC {1} ORDER BY VPNAME ASC", p_iType, m_GetConstraintType(p_iType));
                    else
                        cmd.CommandText = String.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND VPNAME {1} ORDER BY VPNAME ASC", p_iType, m_GetConstraintType(p_iType));
                }
                rs = cmd.Execute(out object oRec);

                while (!rs.EOF)
                {
                    // Only the first column is read; NULL values are skipped and the rest trimmed.
                    if (!DBNull.Value.Equals(rs[0])) l_oLst.Add(rs[0].Trim());
                    rs.MoveNext();
                }

                cmd = null;
                // On success the connection is closed before the list is returned.
                con.Close();
                con = null;
            }
            catch (Exception error)
            {
                // On failure the connection is closed only if it is still open, then the error is
                // passed up.
                if (con != null && con.State == (int)ObjectStateEnum.adStateOpen) con.Close();
                throw error;
            }
            return l_oLst;
        }

        public List<String> GroupList(UMAPIUser p_oLoggedUser)
        {
            List<String> l_oLst = new List<String>();
            Connection con = new Connection();
            Command cmd = new Command();
            Recordset rs = new Recordset();
            try
            {
                con.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = con;

                // Selects groups of type 0 with subtype 0 to 2 that are public or owned by the
                // user, private ones (GRPPUBLIC 0) first, then by name.
                cmd.CommandText = String.Format("SELECT GRPNAME, GRPSUBTYPE, GRPPUBLIC FROM DTSGROUP WHERE GRPTYPE = 0 AND GRPSUBTYPE IN (0,1,2) AND (GRPPUBLIC <> 0 OR GRPOWNER = N'{0}') ORDER BY GRPPUBLIC ASC, GRPNAME ASC", m_EscapeSqlLiteral(p_oLoggedUser.Code));
                rs = cmd.Execute(out object oRec);

                while (!rs.EOF)
                {
                    // Each entry packs name, subtype and public flag as 'name;subtype;public',
                    // e.g. 'G1;2;0'.
                    l_oLst.Add(String.Format("{0};{1};{2}", rs["GRPNAME"].Trim(), (int)rs["GRPSUBTYPE"], (int)rs["GRPPUBLIC"]));
                    rs.MoveNext();
                }

                cmd = null;
                con.Close();
                con = null;
            }
            catch (Exception error)
            {
                if (con != null && con.State == (int)ObjectStateEnum.adStateOpen) con.Close();
                throw error;
            }
            return l_oLst;
        }

        private static short m_GetCurrencynbDec(List<Ccy> l_lstCcy, string p_curr)
        {
            Ccy l_oCcy = l_lstCcy.Find(c => c.Code == p_curr);

            // Unknown currency codes default to 2 decimals. A list holding code K with NbDec 0
            // returns 0 for K and 2 for any other code.
            return (l_oCcy != null) ? l_oCcy.NbDec : (short)2;
        }

        public string m_GetStatusSQL(string p_sTableName, string p_sWithPendingStatus, string p_sWithInfoStatus)
        {
            // A flag of "0" adds a filter excluding that status, and NULL statuses are kept
            // explicitly since <> alone drops them in SQL. For example, table T with pending "0"
            // and info "1" gives ' AND (T.STATUS <> N'PDNG' OR T.STATUS IS NULL)'; other flag
            // values add nothing.
            string substring = ""
                             + (p_sWithPendingStatus == "0" ? string.Format(" AND ({0}.STATUS <> N'PDNG' OR {0}.STATUS IS NULL)", p_sTableName) : "")
                             + (p_sWithInfoStatus == "0" ? string.Format(" AND ({0}.STATUS <> N'INFO' OR {0}.STATUS IS NULL)", p_sTableName) : "");

            return substring;
        }

    }
}

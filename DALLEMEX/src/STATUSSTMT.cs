/*
 * Builds SQL filter fragments that limit which banks and origins a user may see, and runs queries
 * that list matching party names. The constructor chooses one of two modes from the profile name.
 * With "SELFWORKING" it writes NOT IN subqueries over the logged user's profile codes. With any
 * other profile it reads base64-encoded SQL from the widget model XML and fills in its
 * placeholders. AdditionalList reads these fields through m_GetConstraintType, so the constructor
 * must have set them before it runs.
 */
namespace DALLEMEX
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.Xml.XPath;
    using DTSCOMMONPAY.SERVEROBRLib;
    using UMAPILib;

    public partial class STATUSSTMT
    {
        /// <summary>
        /// Debug mode
        /// </summary>
        public bool Debug = false;
        /// <summary>
        /// Self working profile flag
        /// </summary>
        private bool m_bSelfWorking = true;
        /// <summary>
        /// In self-working mode this text stops at XC_TRANSCO.INPUT with no comparison, so it is
        /// only usable once a condition is appended to it.
        /// </summary>
        private string m_strBankDesc = "";
        /// <summary>
        /// Constraint based on BICs
        /// </summary>
        private string m_strBankBicRights = "";
        /// <summary>
        /// Constraint based on Origine
        /// </summary>
        private string m_strOriginRights = "";

        /// <summary>
        /// Sets the mode and the three SQL fragments, and throws "unknown widget model." when no
        /// model node matches the profile.
        /// </summary>
        public STATUSSTMT(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPIUser p_oLoggedUser)
        {
            if (Debug)
            {
                Console.WriteLine("Widgets BKSTATUS is working with " + p_strWidgetProfile + " profile.");
            }

            // The comparison is exact and case-sensitive, so any other spelling takes the
            // widget-model path.
            if (p_strWidgetProfile == "SELFWORKING")
            {
                //bankdescription
                m_strBankDesc = "SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES " +
                  "WHERE XC_TABLES.NOM = 'BIC_DESC' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE " + "AND " + "XC_TRANSCO.INPUT";

                // For example, profiles A and B give N'A',N'B', so the bank fragment becomes " NOT
                // IN (SELECT RTRIM(VPNAME) FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN
                // (N'A',N'B')) ".
                string l_strTargetProfile = m_getProfilesList(p_oLoggedUser);
                m_strBankBicRights = string.Format(" NOT IN (SELECT RTRIM(VPNAME) FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN ({0})) ", l_strTargetProfile);
                m_strOriginRights = string.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) ", l_strTargetProfile);
            }
            else
            {
                m_bSelfWorking = false;
                // Selects the model whose m attribute equals the profile name under the BKSTATUS
                // widget.
                System.Xml.XPath.XPathNavigator l_oWidgetModelNode = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKSTATUS']/model[@m = '" + p_strWidgetProfile + "']");
                if (l_oWidgetModelNode != null)
                {
                    // Chooses the ora or sql child under security/bankbic, so the stored SQL
                    // matches the connected database kind.
                    string l_strExpression = p_oLoggedUser.IsOracleConnection() ? "ora" : "sql";
                    // The stored text is base64 of UTF-8. If the security/bankdescription child is
                    // absent, SelectSingleNode returns null and reading Value throws.
                    m_strBankDesc = Encoding.UTF8.GetString(Convert.FromBase64String(l_oWidgetModelNode.SelectSingleNode("security/bankdescription").Value.ToString()));
                    m_strBankDesc = m_strBankDesc.Replace(@"$INITCATALOG$", p_strWidgetInitCatalog);

                    // The decoded SQL is wrapped as " IN (...) " so it can follow a column name in
                    // AdditionalList.
                    m_strBankBicRights = string.Format(" IN ({0}) ", Encoding.UTF8.GetString(Convert.FromBase64String(l_oWidgetModelNode.SelectSingleNode("security/bankbic/" + l_strExpression).Value.ToString())));
                    m_strBankBicRights = m_strBankBicRights.Replace(@"$INITCATALOG$", p_strWidgetInitCatalog);
                    // The user code lands inside a SQL literal in the stored text, so its quotes
                    // are doubled first.
                    m_strBankBicRights = m_strBankBicRights.Replace(@"$UMUSER$", m_EscapeSqlLiteral(p_oLoggedUser.Code));
                    // Limits origins to the single origin named like the profile; for example,
                    // profile O'X gives " IN ('O''X') ".
                    m_strOriginRights = " IN ('" + m_EscapeSqlLiteral(p_strWidgetProfile) + "') ";
                }
                else
                {
                    throw new Exception("unknown widget model.");
                }
            }
        }

        /// <summary>
        /// Doubles the single quotes of a value pasted into a SQL literal
        /// </summary>
        /// <param name="p_strValue">Value to escape</param>
        /// <returns></returns>
        private static string m_EscapeSqlLiteral(string p_strValue)
        {
            // Null is passed through unchanged; for example, O'Neil becomes O''Neil.
            return (p_strValue == null) ? null : p_strValue.Replace("'", "''");
        }

        /// <summary>
        /// This method help to create the cast of timestamp field
        /// </summary>
        /// <param name="p_bOracle">True -oracle - False -SQL server</param>
        private string m_CastTimeStampFieldToSQLDate(string p_field, bool p_bOracle)
        {
            // Both forms drop the time part of the field: TRUNC on Oracle, CAST AS DATE on SQL
            // Server.
            return (p_bOracle) ? string.Format("TRUNC({0})", p_field) : string.Format("CAST({0} AS DATE)", p_field);
        }

        /// <summary>
        /// This method help to know teh constraint type to apply
        /// </summary>
        /// <param name="p_iType">1 -for banking rights / 2 -for originating centers</param>
        private string m_GetConstraintType(int p_iType)
        {
            // Any value other than 1 returns the origin fragment, not only 2.
            return p_iType == 1 ? m_strBankBicRights : m_strOriginRights;
        }

        /// <summary>
        /// Help to build the profiles list of user
        /// </summary>
        private string m_getProfilesList(UMAPIUser p_oLoggedUser)
        {
            string l_strResult = "";
            int l_iProfilesCount = p_oLoggedUser.Profiles.Count;
            for (int i = 0; i < l_iProfilesCount; ++i)
            {
                if (i != 0)
                {
                    l_strResult += ",";
                }

                // Each profile code is quoted as an N'' literal and joined with commas, with no
                // comma before the first one.
                l_strResult += "N'" + m_EscapeSqlLiteral(p_oLoggedUser.Profiles[i].Code) + "'";
            }

            // With no profiles the result is N'', so the IN (...) list in the constructor is never
            // empty.
            return (l_iProfilesCount == 0) ? "N''" : l_strResult;
        }

        /// <summary>
        /// Opens a connection from the user's connection string, runs one query chosen by mode and
        /// type, and returns the trimmed first-column values.
        /// </summary>
        public List<string> AdditionalList(UMAPIUser p_oLoggedUser, int p_iType)
        {
            List<string> l_lstResult = new List<string>();
            ADODB.Connection l_oConnection = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRst = new ADODB.Recordset();

            try
            {
                // -1 leaves the ADO open options unspecified.
                l_oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

                l_oCmd.ActiveConnection = l_oConnection;
                object l_oObj;
                // In self-working mode, or for types other than 1, the query is built here.
                // Type 1 filters on IDBIC and every other type filters on VPNAME.
                if (!m_bSelfWorking && p_iType == 1)
                {
                    // Here the type 1 fragment has the form " IN (<decoded sql>) ". The text
                    // between its first "(" and last ")" is run as the query itself; for example,
                    // " IN (SELECT X FROM T) " becomes " SELECT X FROM T ".
                    string l_strTemp = m_GetConstraintType(p_iType);
                    int l_iStart = l_strTemp.IndexOf('(');
                    int l_iEnd = l_strTemp.LastIndexOf(')');
                    if (-1 != l_iStart || -1 != l_iEnd)
                    {
                        l_oCmd.CommandText = " " + l_strTemp.Substring(l_iStart + 1, l_iEnd - l_iStart - 1) + " ";
                    }
                }
                else
                {
                    if (p_iType == 1)
                    {
                        // In self-working mode the query reads, for example, "... AND IDBIC NOT IN
                        // (SELECT RTRIM(VPNAME) ...) ORDER BY VPNAME ASC".
                        l_oCmd.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND IDBIC {1} ORDER BY VPNAME ASC", p_iType, m_GetConstraintType(p_iType));
                    }
                    else
                    {
                        l_oCmd.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND VPNAME {1} ORDER BY VPNAME ASC", p_iType, m_GetConstraintType(p_iType));
                    }
                }

                // l_oObj receives the records-affected count, which is not used.
                l_oRst = l_oCmd.Execute(out l_oObj);

                while (!l_oRst.EOF)
                {
                    // Null and DBNull values are skipped, and the others are trimmed to remove
                    // padding.
                    if (!DBNull.Value.Equals(l_oRst[0]) && l_oRst[0] != null)
                    {
                        l_lstResult.Add(l_oRst[0].ToString().Trim());
                    }

                    l_oRst.MoveNext();
                }

                l_oCmd = null;
                // On success the connection is closed here. On error, the catch block closes it
                // only if it is still open, then rethrows.
                l_oConnection.Close();
                l_oConnection = null;
            }
            catch (Exception e)
            {
                if (l_oConnection != null && l_oConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConnection.Close();
                }

                throw e;
            }

            return l_lstResult;
        }

        /// <summary>
        /// Simplified method to recover cuurency infos
        /// </summary>
        /// <param name="p_curr">Currency Code</param>
        private static Int16 m_GetCurrencynbDec(List<Ccy> l_lstCcy, string p_curr)
        {
            // Takes the first currency whose code matches exactly. An unknown code defaults to 2
            // decimals.
            Ccy l_oTempCurrency = l_lstCcy.Find(c => c.Code == p_curr);
            return (l_oTempCurrency != null) ? l_oTempCurrency.NbDec : (Int16)2;
        }
    }
}

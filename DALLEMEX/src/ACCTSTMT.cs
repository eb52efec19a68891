/*
 * Builds SQL filter fragments that limit which accounts, banks, companies and origins a logged
 * user may see, then uses them in ADODB queries that list referential names and user groups. The
 * constructor fills every fragment in one of two ways: for the SELFWORKING profile it writes NOT
 * IN subqueries over the user's profile codes, and otherwise it reads a named model from the
 * widget XML, decodes its Base64 security entries and substitutes placeholders. AdditionalList
 * asks m_GetConstraintType for the fragment that matches a referential type. Each query method
 * opens its own connection and closes it whether the query succeeds or fails.
 */
using System;
using System.Xml.XPath;


using System.Collections.Generic;

using ADODB;

using UMAPILib;

using DTSCOMMONPAY.SERVEROBRLib;


namespace DALLEMEX
{
	public partial class ACCTSTMT
	{
		public string DsnFi;

		public bool Debug = false;

		/// <summary>
		/// Stays true for the SELFWORKING profile; the constructor sets it false when a widget
		/// model supplies the rights, and AdditionalList then runs the model's inner query
		/// directly.
		/// </summary>
		private bool m_bSelfWorking = true;
		/// <summary>
		/// The rights fields hold either " NOT IN (subquery) " or " IN (list or subquery) ", so
		/// callers append them directly after a column name.
		/// </summary>
		private string m_strCpteRights = "";
		private string m_strCpteDesc = "";
		private string m_strBankDesc = "";
		private string m_strBankBicRights = "";
		private string m_strCompanyRights = "";
		private string m_strOriginRights = "";

		public ACCTSTMT(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPIUser p_oLoggedUser)
		{
			if (Debug) Console.WriteLine("Widgets BKACCOUNT is working with " + p_strWidgetProfile + " profile.");

			if (p_strWidgetProfile == "SELFWORKING")
			{
				string l_strProfiles = m_getProfilesList(p_oLoggedUser);

				m_strCpteRights = string.Format(" NOT IN (SELECT COMPTE FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN ({0})) ", l_strProfiles);
				// The description queries end on the compared column expression, so a caller must
				// append the comparison and the value.
				m_strCpteDesc = "SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES WHERE XC_TABLES.NOM = 'RIBs' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE AND CAST(XC_TRANSCO.INPUT AS NCHAR(50))";
				m_strBankDesc = "SELECT OUTPUT FROM XC_TRANSCO, XC_TABLES WHERE XC_TABLES.NOM = 'BIC_DESC' AND XC_TABLES.ID_TABLE = XC_TRANSCO.ID_TABLE AND XC_TRANSCO.INPUT";
				m_strBankBicRights = string.Format(" NOT IN (SELECT RTRIM(VPNAME) FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN ({0})) ", l_strProfiles);
				m_strCompanyRights = string.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ENTITY WHERE PROFILE_CODE IN ({0})) ", l_strProfiles);
				m_strOriginRights = string.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) ", l_strProfiles);
			}
			else
			{
				m_bSelfWorking = false;

                // The profile name is inserted into the XPath predicate unescaped; a profile with
                // no matching model ends in the "unknown widget model." exception.
                XPathNavigator l_objNavModel = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + p_strWidgetProfile + "']");
				if (l_objNavModel != null)
				{
					// Picks the "ora" or "sql" child node of each security entry so that the
					// decoded SQL matches the active database dialect.
					string l_strTargetType = p_oLoggedUser.IsOracleConnection() ? "ora" : "sql";
					// Doubling single quotes lets the user code sit inside a quoted SQL literal
					// where $UMUSER$ is replaced.
					string l_strUserCode = (p_oLoggedUser.Code ?? "").Replace("'", "''");

					m_strCpteRights = string.Format(" IN ({0}) ", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(l_objNavModel.SelectSingleNode("security/account/" + l_strTargetType).Value.ToString())));
					m_strCpteRights = m_strCpteRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
					m_strCpteRights = m_strCpteRights.Replace("$UMUSER$", l_strUserCode);

					m_strCpteDesc = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(l_objNavModel.SelectSingleNode("security/accountdescription/" + l_strTargetType).Value.ToString()));
					m_strCpteDesc = m_strCpteDesc.Replace("$INITCATALOG$", p_strWidgetInitCatalog);

					// Unlike the other entries, bankdescription has no ora/sql child, so the same
					// text is used for both dialects.
					m_strBankDesc = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(l_objNavModel.SelectSingleNode("security/bankdescription").Value.ToString())); // always SQLSERVER
					m_strBankDesc = m_strBankDesc.Replace("$INITCATALOG$", p_strWidgetInitCatalog);

					m_strBankBicRights = string.Format(" IN ({0}) ", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(l_objNavModel.SelectSingleNode("security/bankbic/" + l_strTargetType).Value.ToString())));
					m_strBankBicRights = m_strBankBicRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
					m_strBankBicRights = m_strBankBicRights.Replace("$UMUSER$", l_strUserCode);

					m_strCompanyRights = string.Format(" IN ({0}) ", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(l_objNavModel.SelectSingleNode("security/company/" + l_strTargetType).Value.ToString())));
					m_strCompanyRights = m_strCompanyRights.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
					m_strCompanyRights = m_strCompanyRights.Replace("$UMUSER$", l_strUserCode);

					// The origin restriction is just the profile name itself, quoted, with its
					// single quotes doubled.
					m_strOriginRights = " IN ('" + p_strWidgetProfile.Replace("'", "''") + "') ";
				}
				else
				{
					throw new Exception("unknown widget model.");
				}
			}
		}

		private string m_CastDateTimeToSQLDate(DateTime dt, bool p_bOracle)
		{
			// Formats as yyyy-MM-dd, which is the only pattern the TO_DATE mask in
			// m_CastStringToSQLDate accepts on Oracle.
			return m_CastStringToSQLDate(dt.ToString("yyyy-MM-dd"), p_bOracle);
		}

		private string m_CastStringToSQLDate(string p_date, bool p_bOracle)
		{
			return p_bOracle ? string.Format("CAST(TO_DATE('{0}','YYYY-MM-DD') AS DATE)", p_date) : string.Format("CAST('{0}' AS DATE)", p_date);
		}

		private string m_CastTimeStampFieldToSQLDate(string p_field, bool p_bOracle)
		{
			// TRUNC drops the time part on Oracle, and CAST to DATE does the same on SQL Server,
			// so timestamps compare as whole days.
			return string.Format(p_bOracle ? "TRUNC({0})" : "CAST({0} AS DATE)", p_field);
		}

		private void m_OpenConnection(Connection p_oConn, UMAPIUser p_oLoggedUser)
		{
			p_oConn.Open(p_oLoggedUser.ActiveConnection);
			// The session setting applies only to this connection, so it is reissued on every open
			// for Oracle.
			if (p_oLoggedUser.IsOracleConnection())
			{
				/* for performance */
				object l_objRecords = System.Type.Missing;
				string l_strSqlRequest = "alter session set \"_optimizer_push_pred_cost_based\" = false";
				Command l_oCmd = new Command();
				l_oCmd.ActiveConnection = p_oConn;
				l_oCmd.CommandText = l_strSqlRequest;
				object l_objParameters = System.Type.Missing;
				l_oCmd.Execute(out l_objRecords, ref l_objParameters, (int)ExecuteOptionEnum.adExecuteNoRecords);
			}
		}

		private string m_GetConstraintType(int p_iType)
		{
			switch (p_iType)
			{
				// Any type other than bank or company falls through to the origin restriction.
				case (int)DTS_REFERENTIAL_TYPE.DTS_REFERENTIAL_BANK:
					
					return m_strBankBicRights;
					
				case (int)DTS_REFERENTIAL_TYPE.DTS_REFERENTIAL_COMPANY:
					
					return m_strCompanyRights;
					
				default:
					
					return m_strOriginRights;
			}
		}

		private string m_getProfilesList(UMAPIUser p_oLoggedUser)
		{
			// Builds a comma list of N-prefixed literals, for example profiles A and O'B give
			// N'A',N'O''B'.
			string l_strReturn = "";

			int userProfilesCount = p_oLoggedUser.Profiles.Count;
			for (int i = 0; i < userProfilesCount; i++)
			{
				if (i != 0) l_strReturn += ",";
				l_strReturn += "N'" + (p_oLoggedUser.Profiles[i].Code ?? "").Replace("'", "''") + "'";
			}

			// With no profiles it returns N'' instead of an empty string, so the surrounding "IN
			// ()" stays valid SQL.
			if (userProfilesCount == 0)
			{
				return "N''";
			}
			else
			{
				return l_strReturn;
			}
		}

		public List <string> AdditionalList (UMAPIUser p_oLoggedUser, int p_iType)
		{
			// returns the list matching the p_iType referential type

			List<string> l_oSegments = new List<string>();

			Connection l_oConn       = new Connection();
			Command    l_oCmd        = new Command();
			Recordset  l_oRecords    = new Recordset();

			try
			{
				l_oConn.Open(p_oLoggedUser.ActiveConnection);
				l_oCmd.ActiveConnection           = l_oConn;
				
				object l_objRecords;

				// In model mode the bank and company fragments look like " IN (SELECT ...) ". The
				// text between the first '(' and the last ')' becomes the command, so " IN (SELECT
				// X FROM T) " runs as " SELECT X FROM T ".
				if (!m_bSelfWorking && (p_iType == (int)DTS_REFERENTIAL_TYPE.DTS_REFERENTIAL_BANK || p_iType == (int)DTS_REFERENTIAL_TYPE.DTS_REFERENTIAL_COMPANY))
				{
					string l_strForSegments = m_GetConstraintType(p_iType);

					int l_iStart = l_strForSegments.IndexOf('(');
					int l_iEnd   = l_strForSegments.LastIndexOf(')');

					if (l_iStart != -1 || l_iEnd != -1)
					{
						l_oCmd.CommandText = string.Concat(" ", l_strForSegments.Substring(l_iStart + 1, l_iEnd - l_iStart - 1), " ");
					}
				}
				else
				{
					// Banks are filtered on IDBIC, while companies and origins are filtered on
					// VPNAME; both results are ordered by VPNAME.
					if (p_iType == (int)DTS_REFERENTIAL_TYPE.DTS_REFERENTIAL_BANK)
                        l_oCmd.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND IDBIC {1} ORDER BY VPNAME ASC", p_iType, m_GetConstraintType(p_iType));
					else
						l_oCmd.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} AND VPNAME {1} ORDER BY VPNAME ASC", p_iType, m_GetConstraintType(p_iType));
				}

				l_oRecords = l_oCmd.Execute(out l_objRecords);

				while (!l_oRecords.EOF)
				{
					// Null and DBNull values in the first column are skipped, so the list holds
					// only non-empty names.
					if (l_oRecords[0] != null && !l_oRecords[0].Equals(DBNull.Value))
					{
						l_oSegments.Add((l_oRecords[0]).Trim());
					}
					l_oRecords.MoveNext();
				}
				l_oCmd = null;
				l_oConn.Close();
				l_oConn = null;
			}
			catch (Exception e)
			{
				// Closes the connection only if it is still open, then rethrows so the caller
				// still sees the failure.
				if (l_oConn != null && l_oConn.State == (int)ObjectStateEnum.adStateOpen) l_oConn.Close();
				throw e;
			}
			return l_oSegments;
		}

		public List<string> GroupList(UMAPIUser p_oLoggedUser)
		{
			List<string> l_oSegments = new List<string>();
            Connection l_oConn = new Connection();
            Command l_oCmd = new Command();
            Recordset l_oRecords = new Recordset();

			try
			{
				l_oConn.Open(p_oLoggedUser.ActiveConnection);
				l_oCmd.ActiveConnection = l_oConn;

                object l_objRecords;

                // Returns non-group-type entries of subtypes 0 to 2 that are public or owned by
                // the user; ordering by GRPPUBLIC ascending lists private groups before public
                // ones.
                l_oCmd.CommandText = string.Format("SELECT GRPNAME, GRPSUBTYPE, GRPPUBLIC FROM DTSGROUP WHERE GRPTYPE = 0 AND GRPSUBTYPE IN (0,1,2) AND (GRPPUBLIC <> 0 OR GRPOWNER = N'{0}') ORDER BY GRPPUBLIC ASC, GRPNAME ASC", (p_oLoggedUser.Code ?? "").Replace("'", "''"));
				l_oRecords = l_oCmd.Execute(out l_objRecords);

				while (!l_oRecords.EOF)
				{
					// Each entry is "name;subtype;public", for example "Payroll;1;0", which the
					// caller must split on ';'.
					l_oSegments.Add(string.Format("{0};{1};{2}", ((string)l_oRecords["GRPNAME"]).Trim(), (int)l_oRecords["GRPSUBTYPE"], (int)l_oRecords["GRPPUBLIC"]));
					l_oRecords.MoveNext();
				}
				l_oCmd = null;
				l_oConn.Close();
				l_oConn = null;
			}
			catch (Exception e)
			{
				if (l_oConn != null && l_oConn.State == (int)ObjectStateEnum.adStateOpen) l_oConn.Close();
				throw e;
			}
			return l_oSegments;
		}

		private static short m_GetCurrencynbDec(List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy, string p_curr)
		{
			// Looks up the currency by exact code; an unknown or absent currency falls back to 2
			// decimals.
			DTSCOMMONPAY.SERVEROBRLib.Ccy l_oCcy = l_lstCcy.Find(c => c.Code == p_curr);
			return l_oCcy != null ? l_oCcy.NbDec : (short)2;
		}
	}
}

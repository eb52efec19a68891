/*
 * Restricts bank-report data to what a user may see, and runs the queries that list the origins,
 * accounts, banks and users that user may use. The constructor builds three SQL fragments once and
 * stores them in fields. It builds them either from the user's profiles in the UM_PROFILES_*
 * tables or from base64-encoded queries held in a widget XML model. OriginList, AccountList,
 * BankList and the permission checks then splice those fragments into commands run over ADODB
 * connections opened from the user's ActiveConnection. Four-eyes helpers compare the logged user
 * with the last user who acted on a report.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.XPath;

namespace DALLEMEX
{
	/// <summary>
	/// Description résumée de REPORTSTMT.
	/// </summary>
	public partial class REPORTSTMT
	{
		public const string _NO_ACTIVATION_MSG_ = "Activation is disabled";
		public const string _4EYES_ERROR_MSG_ = "4 eyes error";

		/// <summary>
		/// Report status values matched against RPTSTATUS; CountInactive binds the inactive one as
		/// a query parameter.
		/// </summary>
		public const int _STATUS_INACTIF_ = 0;
		public const int _STATUS_ACTIF_ = 1;

		public string	DsnFi {
			get;
			set;
		}

		/// <summary>
		/// Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
		/// becomes O''Neil; null yields an empty string.
		/// </summary>
		private static string m_SqlQuote(string p_value)
		{
			return p_value == null ? "" : p_value.Replace("'", "''");
		}

		/// <summary>
		/// Builds a comma-separated list of N'...' literals from profile codes, for use inside an
		/// SQL IN (...). With no ForUser it reads the logged user's profiles. Otherwise it opens
		/// that user through UMAPI, using the logged user's workgroup details, and reads that
		/// user's profiles. For codes A and O'B the result is N'A',N'O''B'.
		/// </summary>
		private string m_getProfilesList(UMAPILib.UMAPIUser p_oLoggedUser, string p_ForUser)
		{
			string lstProfile = "";
			int profilesCount = 0;

			if (p_ForUser == null)
			{
				profilesCount = ((UMAPILib.UMAPIProfiles)p_oLoggedUser.Profiles).Count;
				for (int i = 0; i < profilesCount; i++)
				{
					if (i != 0)
						lstProfile += ",";
					lstProfile += "N'" + m_SqlQuote(((UMAPILib.UMAPIProfile)((UMAPILib.UMAPIProfiles)p_oLoggedUser.Profiles)[i]).Code) + "'";
				}
			}
			else
			{
				UMAPILib.UMAPIUser effectiveUmUser = new UMAPILib.UMAPIUser();
				UMAPILib.UMAPIUsers users = new UMAPILib.UMAPIUsers();
				users.CopyWorkgroupInfos(p_oLoggedUser);
				users.OpenSingleUser(p_oLoggedUser.Database, p_oLoggedUser, p_ForUser);
				// The profiles come from the first user returned by OpenSingleUser.
				effectiveUmUser = (UMAPILib.UMAPIUser)users[0];
				effectiveUmUser.CopyWorkgroupInfos(users);
				profilesCount = ((UMAPILib.UMAPIProfiles)effectiveUmUser.Profiles).Count;
				for (int i = 0; i < profilesCount; i++)
				{
					if (lstProfile != "")
						lstProfile += ",";
					lstProfile += "N'" + m_SqlQuote(((UMAPILib.UMAPIProfile)((UMAPILib.UMAPIProfiles)effectiveUmUser.Profiles)[i]).Code) + "'";
				}
			}
			// With zero profiles the method returns N'', so the IN list still holds one item and
			// matches only an empty code.
			return profilesCount == 0 ? "N''" : lstProfile;
		}

		public bool Debug = false;
		/// <summary>
		/// Fragments set by the constructor and read by the list and check methods: a predicate on
		/// VPNAME, an account query returning UCMPT, and a bank query returning BIC.
		/// </summary>
		private string m_strOriginRights = "";
		private string m_strAccountList = "";
		private string m_strBankList = "";
		/// <summary>
		/// Constructeur normal.
		/// </summary>
		public REPORTSTMT(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPILib.UMAPIUser p_oLoggedUser, string p_foruser = null)
		{
			if (Debug) Console.WriteLine("Widgets BKREPORT is working with " + p_strWidgetProfile + " profile.");
			// SELFWORKING derives rights from the profile tables. Origins listed for any profile
			// are excluded, while the listed accounts and banks are selected.
			if (p_strWidgetProfile == "SELFWORKING")
			{
				string strLstProfile = m_getProfilesList(p_oLoggedUser, p_foruser);

				m_strOriginRights = " NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN (" + strLstProfile + ")) ";
				m_strAccountList = "SELECT COMPTE AS UCMPT FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN (" + strLstProfile + ")";
				m_strBankList = "SELECT VPNAME AS BIC FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN (" + strLstProfile + ")";
			}
			else
			{
				// Any other profile name must match a model element of the BKREPORT widget, or the
				// constructor throws.
				XPathNavigator objXmlNodeModel = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKREPORT']/model[@m = '" + p_strWidgetProfile + "']");
				if (objXmlNodeModel != null)
				{
					// Only the origin whose VPNAME equals the profile name is allowed.
					m_strOriginRights = " IN ('" + m_SqlQuote(p_strWidgetProfile) + "') ";
					// The account query is stored base64-encoded, with one variant per database
					// type chosen by IsOracleConnection. The $INITCATALOG$ and $UMUSER$
					// placeholders are then substituted, and the user is ForUser when it is given.
					m_strAccountList = Encoding.UTF8.GetString(Convert.FromBase64String((objXmlNodeModel.SelectSingleNode("security/account/" + (p_oLoggedUser.IsOracleConnection() ? "ora" : "sql")).Value.ToString())));
					m_strAccountList = m_strAccountList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
					m_strAccountList = m_strAccountList.Replace("$UMUSER$", m_SqlQuote(p_foruser == null ? p_oLoggedUser.Code : p_foruser));
					// The bank query variant is chosen instead by whether the catalog name starts
					// with a double quote, and its $UMUSER$ is the logged user's code even when
					// ForUser is given.
					if (p_strWidgetInitCatalog.StartsWith("\""))
					{
						m_strBankList = Encoding.UTF8.GetString(Convert.FromBase64String((objXmlNodeModel.SelectSingleNode("data/bank/ora").Value.ToString())));
						m_strBankList = m_strBankList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
						m_strBankList = m_strBankList.Replace("$UMUSER$", m_SqlQuote(p_oLoggedUser.Code));
					}
					else
					{
						m_strBankList = Encoding.UTF8.GetString(Convert.FromBase64String((objXmlNodeModel.SelectSingleNode("data/bank/sql").Value.ToString())));
						m_strBankList = m_strBankList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
						m_strBankList = m_strBankList.Replace("$UMUSER$", m_SqlQuote(p_oLoggedUser.Code));
					}
				}
				else
					throw new Exception("unknown widget model.");
			}
		}

		/// <summary>
		/// Lists the type-1000 partner names allowed by the origin predicate, trimmed and in
		/// ascending order.
		/// </summary>
		public List<string> OriginList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> listOfOrigin = new List<string>();
			
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCommand = new ADODB.Command();
			
			ADODB.Recordset oRecordset = new ADODB.Recordset();

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection,"","",-1);

				oCommand.ActiveConnection = oConn;
				
				oCommand.CommandText = string.Format(
					"SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME {0} ORDER BY VPNAME ASC",
					m_strOriginRights
				);
				oRecordset = oCommand.Execute();
				while (!oRecordset.EOF)
				{
					listOfOrigin.Add(((string)oRecordset["VPNAME"]).Trim());
					oRecordset.MoveNext();
				}

				oCommand = null;
				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				// Closes the connection only if it is still open, then rethrows.
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) oConn.Close();
				throw e;
			}

			return listOfOrigin;
		}

		/// <summary>
		/// Lists user codes in ascending order, excluding those matching the LIKE pattern SRVC_%,
		/// where _ matches any single character.
		/// </summary>
		public List<string> UserList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> listOfUsers = new List<string>();

			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCommand = new ADODB.Command();

			ADODB.Recordset oRecordset = new ADODB.Recordset();

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

				oCommand.ActiveConnection = oConn;

				oCommand.CommandText = string.Format("SELECT USER_CODE FROM UM_USERS WHERE USER_CODE NOT LIKE 'SRVC_%' ORDER BY USER_CODE ASC");
				oRecordset = oCommand.Execute();
				while (!oRecordset.EOF)
				{
					listOfUsers.Add(oRecordset["USER_CODE"]);
					oRecordset.MoveNext();
				}

				oCommand = null;
				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) oConn.Close();
				throw e;
			}
			return listOfUsers;
		}

		/// <summary>
		/// Runs the account query built by the constructor and returns the trimmed UCMPT values.
		/// </summary>
		public List<string> AccountList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> listOfAccounts = new List<string>();

			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCommand = new ADODB.Command();
			
			ADODB.Recordset oRecordset = new ADODB.Recordset();

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection,"","",-1);

				oCommand.ActiveConnection = oConn;
				
				oCommand.CommandText = string.Format(this.m_strAccountList);
				oRecordset = oCommand.Execute();
				while (!oRecordset.EOF)
				{
					listOfAccounts.Add(((string)oRecordset["UCMPT"]).Trim());
					oRecordset.MoveNext();
				}

				oCommand = null;
				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) oConn.Close();
				throw e;
			}

			return listOfAccounts;
		}

		/// <summary>
		/// Runs the bank query built by the constructor and returns the trimmed BIC values.
		/// </summary>
		public List<string> BankList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> listOfBic = new List<string>();
			
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCommand = new ADODB.Command();
			
			ADODB.Recordset oRecordset = new ADODB.Recordset();

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection,"","",-1);

				oCommand.ActiveConnection = oConn;
				
				oCommand.CommandText = string.Format(this.m_strBankList);
				oRecordset = oCommand.Execute();
				while (!oRecordset.EOF)
				{
					listOfBic.Add(((string)oRecordset["BIC"]).Trim());
					oRecordset.MoveNext();
				}

				oCommand = null;
				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) oConn.Close();
				throw e;
			}

			return listOfBic;
		}

		/// <summary>
		/// Counts reports of types 1 to 4 whose status is inactive, and returns 0 when the query
		/// yields no row.
		/// </summary>
		public static int CountInactive(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCommand = new ADODB.Command();

			ADODB.Recordset oRecordset = new ADODB.Recordset();

			int nRecordCount = 0;

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection,"","",-1);

				oCommand.ActiveConnection = oConn;

				oCommand.CommandText = "SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE IN (1,2,3,4) AND RPTSTATUS=?";

				int position = 0;
				// The status is bound to the positional ? as a numeric parameter with precision 1
				// and scale 0, rather than spliced into the SQL text.
				oCommand.Parameters.Append(oCommand.CreateParameter("STATUS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, _STATUS_INACTIF_));
				oCommand.Parameters[position].NumericScale = 0;
				oCommand.Parameters[position].Precision = 1;
				position++;
				
				oRecordset = oCommand.Execute();

				if (!oRecordset.EOF)
					nRecordCount = (Int32)oRecordset[0];

				oCommand = null;
				oConn.Close();
				oConn = null;

				return nRecordCount;
			}
			catch (Exception e)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) oConn.Close();
				throw e;
			}
		}

		/// <summary>
		/// When the policy enables four-eyes, the user who last acted on a report may not act on it
		/// again.
		/// </summary>
		private static void m_Check4eyes(UMAPILib.UMAPIUser p_oLoggedUser, Report p_oReport, UMAPILib.PasswordPolicyWeb p_pp)
		{
			if (p_pp.FourEyesBankreport && p_oLoggedUser.Code == p_oReport.lastactionuser)
				throw new Exception(_4EYES_ERROR_MSG_);
		}

		/// <summary>
		/// When four-eyes applies, returns an AND clause that excludes reports whose RPTUSERCODE is
		/// the logged user. Otherwise it returns an empty string, so the caller can append the
		/// result either way.
		/// </summary>
		private static string m_Add4eyesSQL(UMAPILib.UMAPIUser p_oLoggedUser, UMAPILib.PasswordPolicyWeb p_pp)
		{
			return p_pp.FourEyesBankreport ? string.Format(" AND RPTUSERCODE <> N'{0}'", m_SqlQuote(p_oLoggedUser.Code)) : "";
		}

		/// <summary>
		/// Uses the caller's open connection and leaves it open. Throws when the origin is not a
		/// type-1000 partner or fails the origin predicate.
		/// </summary>
		private void m_CheckOrigin(ADODB.Connection p_oConn, string p_origin)
		{
			ADODB.Command oCommand = new ADODB.Command();
			ADODB.Recordset oRecordset = new ADODB.Recordset();

			oCommand.ActiveConnection = p_oConn;
			oCommand.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME = N'{0}' AND VPNAME {1} ", m_SqlQuote(p_origin), this.m_strOriginRights);
			oRecordset = oCommand.Execute();
			if (oRecordset.EOF)
				throw new Exception("Data permission error");
		}
		private void m_CheckAccounts(UMAPILib.UMAPIUser p_oLoggedUser, List<string> p_accounts)
		{
			// Loads the allowed accounts on a separate connection opened by AccountList.
			List<string> lstAccount = AccountList(p_oLoggedUser);
			// Under SELFWORKING the account query names UM_PROFILES_ACCOUNT, and its rows count as
			// accounts to exclude, so the check passes only if no requested account appears among
			// them. Otherwise every requested account must appear. Example: with rows {A,B}, the
			// request {C} passes the first rule and fails the second, while {A,C} fails both. An
			// empty request passes both.
			bool bZeroValid = m_strAccountList.Contains("UM_PROFILES_ACCOUNT");
			bool bAccValid = bZeroValid ? p_accounts.FindIndex(acc => lstAccount.FindIndex(elt => elt == acc) != -1) == -1 : p_accounts.FindIndex(acc => lstAccount.FindIndex(elt => elt == acc) == -1) == -1;
			if (!bAccValid)
				throw new Exception("Data permission error");
		}
	}
}

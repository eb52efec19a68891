/*
 * Manages scheduled delete definitions: one header row per definition in DTSREPORT and typed
 * name/value setting rows in DTSREPORTDATA, each call opening its own ADODB connection from the
 * logged user's connection string. The constructor fixes two SQL pieces for the instance, built
 * either from the user's profiles or from a widget model in an XML document: an origin filter
 * placed right after VPNAME or RPTVPNAME columns, and a query that yields the permitted or
 * forbidden accounts. Listing and checking methods reuse those pieces, so one instance serves one
 * profile choice. Create and update run in a transaction that checks origin and accounts and then
 * inserts or replaces setting rows. Update, delete, activate and deactivate first reload the
 * stored header through the origin filter and apply a four-eyes rule, in code and again in the SQL
 * WHERE, that blocks the user who last acted on the row.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Dynamic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Xml.XPath;

namespace DALLEMEX
{
	/// <summary>
	/// Holds the origin filter and account query built at construction; the nested Delete and
	/// DeleteData classes carry header fields and setting values between callers and the database.
	/// </summary>
	public class DELETESTMT
	{
		/// <summary>
		/// Thrown by DeleteActivate and DeleteDeactivate when the password policy's
		/// ActivateBankdelete flag is off, before any connection is opened.
		/// </summary>
		public const string _NO_ACTIVATION_MSG_ = "Activation is disabled";

		/// <summary>
		/// Thrown by m_Check4eyes when four-eyes is on and the current user is the stored row's
		/// last actor.
		/// </summary>
		public const string _4EYES_ERROR_MSG_ = "4 eyes error";

		/// <summary>
		/// RPTSTATUS value for a definition that waits for activation; DeleteCreate writes it when
		/// ActivateBankdelete is on, DeleteDeactivate writes it, and CountInactive counts rows
		/// holding it.
		/// </summary>
		public const int _STATUS_INACTIF_ = 0;

		/// <summary>
		/// m_FillDelete maps only this RPTSTATUS value to active = true; any other stored value
		/// reads as inactive.
		/// </summary>
		public const int _STATUS_ACTIF_ = 1;

		public string DsnFi { get; set; }

		public bool Debug = false;

		/// <summary>
		/// SQL fragment of the form " IN (...) " or " NOT IN (...) " that is glued directly after a
		/// VPNAME or RPTVPNAME column in OriginList, m_CheckOrigin, m_GetStoredDelete and
		/// DeleteList; the constructor either sets it or throws, so those queries see a full
		/// predicate.
		/// </summary>
		private string m_strOriginRights = "";

		/// <summary>
		/// Complete SELECT whose rows carry the account in a UCMPT column; AccountList executes it,
		/// and m_CheckAccounts also reads its text to choose between deny-list and allow-list
		/// handling.
		/// </summary>
		private string m_strAccountList = "";

		/// <summary>
		/// Returns the profile codes as a comma-separated list of N'...' literals for use inside IN
		/// (...): the logged user's profiles when p_ForUser is null, otherwise those of the user
		/// named by p_ForUser, loaded on the logged user's database. With profiles P1 and P2 the
		/// result is N'P1',N'P2'; with no profiles it is N'' so the IN clause stays valid and
		/// matches no real profile code.
		/// </summary>
		private string m_getProfilesList(UMAPILib.UMAPIUser p_oLoggedUser, string p_ForUser)
		{
			string result = "";
			int count = 0;
			if (p_ForUser == null)
			{
				count = p_oLoggedUser.Profiles.Count;
				for (int i = 0; i < count; i++)
				{
					// A comma goes before every entry but the first; the second loop reaches the
					// same separators by testing whether the result is still empty.
					if (i != 0)
					{
						result += ",";
					}
					result = result + "N'" + p_oLoggedUser.Profiles[i].Code + "'";
				}
			}
			else
			{
				// The other user is loaded through a UMAPIUsers collection that gets the logged
				// user's workgroup information first; the element at index 0 is then taken as that
				// user and given the collection's workgroup information.
				UMAPILib.UMAPIUser uMAPIUser = new UMAPILib.UMAPIUser();
				UMAPILib.UMAPIUsers uMAPIUsers = new UMAPILib.UMAPIUsers();
				uMAPIUsers.CopyWorkgroupInfos(p_oLoggedUser);
				uMAPIUsers.OpenSingleUser(p_oLoggedUser.Database, p_oLoggedUser, p_ForUser);
				uMAPIUser = uMAPIUsers[0];
				uMAPIUser.CopyWorkgroupInfos(uMAPIUsers);
				count = uMAPIUser.Profiles.Count;
				for (int j = 0; j < count; j++)
				{
					if (result != "")
					{
						result += ",";
					}
					result = result + "N'" + uMAPIUser.Profiles[j].Code + "'";
				}
			}
			// count holds the profile count of whichever user was read, so zero means neither loop
			// added anything.
			if (count != 0)
			{
				return result;
			}
			return "N''";
		}

		/// <summary>
		/// Doubles each single quote so the value can sit inside an N'...' literal, and turns null
		/// into an empty string; for example O'Brien becomes O''Brien.
		/// </summary>
		private static string m_SqlEscape(string p_value)
		{
			return (p_value ?? "").Replace("'", "''");
		}

		/// <summary>
		/// Picks the rights source. For the profile SELFWORKING, origins and accounts come from the
		/// profile tables for the user's profiles. For any other profile, the widget model with
		/// that name under widget BKDELETE must exist, or construction fails with "unknown widget
		/// model."; its origin filter admits only the origin whose name equals the profile, and its
		/// account query is read from the model's XML.
		/// </summary>
		public DELETESTMT(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPILib.UMAPIUser p_oLoggedUser, string p_foruser = null)
		{
			if (Debug)
			{
				Console.WriteLine("Widgets BKDELETE is working with " + p_strWidgetProfile + " profile.");
			}
			if (p_strWidgetProfile == "SELFWORKING")
			{
				// With profiles P1 and P2 the origin filter becomes NOT IN (SELECT VPNAME FROM
				// UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN (N'P1',N'P2')), so origins listed for
				// those profiles are excluded, and the account query lists the accounts tied to
				// the same profiles.
				string strLstProfile = m_getProfilesList(p_oLoggedUser, p_foruser);
				m_strOriginRights = $" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({strLstProfile})) ";
				m_strAccountList = $"SELECT COMPTE AS UCMPT FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN ({strLstProfile})";
			}
			else
			{
				// The model attribute m must equal the profile text exactly; a null result here is
				// what sends control to the exception below.
				XPathNavigator xPathNavigator = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKDELETE']/model[@m = '" + p_strWidgetProfile + "']");
				if (xPathNavigator != null)
				{
					// In this mode the profile name itself is the only accepted origin.
					m_strOriginRights = " IN ('" + p_strWidgetProfile + "') ";
					// Reads the ora or sql child of security/account according to the connection
					// type, Base64-decodes it and takes the bytes as UTF-8 text; that text is the
					// account query.
					m_strAccountList = Encoding.UTF8.GetString(Convert.FromBase64String(xPathNavigator.SelectSingleNode("security/account/" + (p_oLoggedUser.IsOracleConnection() ? "ora" : "sql")).Value.ToString()));
					// Placeholders are replaced after decoding: $INITCATALOG$ with the widget
					// catalog as given, and $UMUSER$ below with the quote-escaped code of
					// p_foruser when supplied, otherwise of the logged user.
					m_strAccountList = m_strAccountList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
					m_strAccountList = m_strAccountList.Replace("$UMUSER$", m_SqlEscape((p_foruser == null) ? p_oLoggedUser.Code : p_foruser));
				}
				else
				{
					throw new Exception("unknown widget model.");
				}
			}
		}

		/// <summary>
		/// Returns the names of parties with TYPE_PARTENAIRE 1000 that pass the origin filter,
		/// sorted ascending and trimmed. The connection is closed on success; on failure it is
		/// closed only if open and the exception is raised again.
		/// </summary>
		public List<string> OriginList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> list = new List<string>();
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME {0} ORDER BY VPNAME ASC", m_strOriginRights);

				// C# trick to omit optional parameters
				object affectedRows = System.Reflection.Missing.Value;
				object noParameters = System.Reflection.Missing.Value;

				// The last argument -1 leaves the command type unspecified so ADO works it out
				// from the text.
				recordset = command.Execute(out affectedRows, ref noParameters, -1);
				while (!recordset.EOF)
				{
					// Names are trimmed so they compare equal to values the caller sends back,
					// which m_CheckOrigin and DeleteCreate use as origins.
					list.Add(recordset["VPNAME"].Trim());
					recordset.MoveNext();
				}
				command = null;
				connection.Close();
				connection = null;
				return list;
			}
			catch (Exception ex)
			{
				// Open itself can fail, so Close is called only when the state shows the
				// connection open.
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Returns every user code in UM_USERS, ascending, leaving out codes that match the pattern
		/// SRVC_%; unlike the other lists it applies no origin or account rights.
		/// </summary>
		public List<string> UserList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> list = new List<string>();
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("SELECT USER_CODE FROM UM_USERS WHERE USER_CODE NOT LIKE 'SRVC_%' ORDER BY USER_CODE ASC");

				// C# trick to omit optional parameters
				object affectedRows = System.Reflection.Missing.Value;
				object noParameters = System.Reflection.Missing.Value;

				recordset = command.Execute(out affectedRows, ref noParameters, -1);
				while (!recordset.EOF)
				{
					list.Add(recordset["USER_CODE"]);
					recordset.MoveNext();
				}
				recordset.Close();
				command = null;
				connection.Close();
				connection = null;
				return list;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Executes the account query built by the constructor and returns each UCMPT value
		/// trimmed. The text passes through string.Format with no arguments, so any brace in it
		/// must appear doubled or the call throws FormatException.
		/// </summary>
		public List<string> AccountList(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			List<string> list = new List<string>();
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = connection;
				command.CommandText = string.Format(m_strAccountList);

                // C# trick to omit optional parameters
                object affectedRows = System.Reflection.Missing.Value;
                object noParameters = System.Reflection.Missing.Value;

				recordset = command.Execute(out affectedRows, ref noParameters, -1);
				while (!recordset.EOF)
				{
					list.Add(recordset["UCMPT"].Trim());
					recordset.MoveNext();
				}
				recordset.Close();
				command = null;
				connection.Close();
				connection = null;
				return list;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Counts delete rows of types 201 to 204 whose status is inactive, across all origins,
		/// since this static method has no access to the instance's origin filter. Returns 0 when
		/// the query yields no row.
		/// </summary>
		public static int CountInactive(UMAPILib.UMAPIUser p_oLoggedUser)
		{
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			int nRecordCount = 0;
			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = oConn;
				command.CommandText = "SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE IN (201,202,203,204) AND RPTSTATUS=?";
				// position tracks the index of the parameter just appended so scale and precision
				// are set on that parameter.
				int position = 0;
				// The status is bound to the ? placeholder as a numeric input of precision 1 and
				// scale 0, which holds both status values.
				command.Parameters.Append(command.CreateParameter("STATUS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, _STATUS_INACTIF_));
				command.Parameters[position].NumericScale = 0;
				command.Parameters[position].Precision = 1;
				position++;

				// C# trick to omit optional parameters
                object oRecordAffected = System.Reflection.Missing.Value;
                object noParameters = System.Reflection.Missing.Value;

				recordset = command.Execute(out oRecordAffected, ref noParameters, -1);
				if (!recordset.EOF)
				{
					nRecordCount = (int)recordset[0];
				}
				command = null;
				oConn.Close();
				oConn = null;
				return nRecordCount;
			}
			catch (Exception ex)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					oConn.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// With the policy flag FourEyesBankdelete on, the user who last acted on the stored row
		/// may not act on it again: if U1 saved or activated a row, U1 gets the four-eyes exception
		/// here while U2 passes. With the flag off nothing is checked.
		/// </summary>
		private static void m_Check4eyes(UMAPILib.UMAPIUser p_oLoggedUser, Delete p_oDelete, UMAPILib.PasswordPolicyWeb p_pp)
		{
			if (p_pp.FourEyesBankdelete && p_oLoggedUser.Code == p_oDelete.lastactionuser)
			{
				throw new Exception(_4EYES_ERROR_MSG_);
			}
		}

		/// <summary>
		/// SQL form of the same rule, appended to the WHERE of UPDATE and DELETE statements: for
		/// user U1 it yields AND RPTUSERCODE &lt;&gt; N'U1', so a row last touched by U1 is not
		/// changed even if its user changed after m_Check4eyes ran. Empty when the flag is off.
		/// </summary>
		private static string m_Add4eyesSQL(UMAPILib.UMAPIUser p_oLoggedUser, UMAPILib.PasswordPolicyWeb p_pp)
		{
			if (p_pp.FourEyesBankdelete)
			{
				return string.Format(" AND RPTUSERCODE <> N'{0}'", m_SqlEscape(p_oLoggedUser.Code));
			}
			return "";
		}

		/// <summary>
		/// Confirms on the caller's connection that the origin is a party of TYPE_PARTENAIRE 1000
		/// that also passes the instance's origin filter; no row means the origin is out of reach
		/// and "Data permission error" is thrown. Running on the caller's connection keeps the
		/// check inside the caller's transaction.
		/// </summary>
		private void m_CheckOrigin(ADODB.Connection p_oConn, string p_origin)
		{
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			command.ActiveConnection = p_oConn;
			command.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME = N'{0}' AND VPNAME {1} ", m_SqlEscape(p_origin), m_strOriginRights);

			// C# trick to omit optional arguments
			object affectedRows = null;
			object noParameters = System.Type.Missing;
			recordset = command.Execute(out affectedRows, ref noParameters, -1);
			if (recordset.EOF)
			{
				throw new Exception("Data permission error");
			}
		}

		/// <summary>
		/// Reloads the header row by id, restricted to types 201 to 204 and to the origin filter,
		/// and returns it as a new Delete. A row that does not exist and a row outside the user's
		/// origins both raise "Data permission error". The four-eyes check then uses the stored
		/// last actor, not the one in the caller's object.
		/// </summary>
		private Delete m_GetStoredDelete(ADODB.Connection p_oConn, long p_elmntid)
		{
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			command.ActiveConnection = p_oConn;
			command.CommandText = string.Format("SELECT * FROM DTSREPORT WHERE RPTTYPE IN (201,202,203,204) AND RPTID = {0} AND RPTVPNAME {1}", p_elmntid, m_strOriginRights);

			// C# trick to omit optional arguments
			object affectedRows = null;
			object noParameters = System.Type.Missing;
			recordset = command.Execute(out affectedRows, ref noParameters, -1);
			if (recordset.EOF)
			{
				throw new Exception("Data permission error");
			}
			Delete storedDelete = new Delete();
			m_FillDelete(storedDelete, recordset);
			recordset.Close();
			command = null;
			return storedDelete;
		}

		/// <summary>
		/// Chooses the rule by the account query text. When it reads UM_PROFILES_ACCOUNT (the
		/// SELFWORKING query) the list is a deny list and any requested account found in it fails;
		/// otherwise the list is an allow list and any requested account absent from it fails. With
		/// list {A1, A2}: request {A3} passes deny and fails allow, {A1} fails deny and passes
		/// allow, {A1, A3} fails both.
		/// </summary>
		private void m_CheckAccounts(UMAPILib.UMAPIUser p_oLoggedUser, List<string> p_accounts)
		{
			// AccountList opens its own connection, so this read is outside the caller's
			// transaction; matches are exact and case-sensitive against trimmed list values.
			List<string> lstAccount = AccountList(p_oLoggedUser);
			if (m_strAccountList.Contains("UM_PROFILES_ACCOUNT"))
			{
				if (p_accounts.FindIndex((string acc) => lstAccount.FindIndex((string elt) => elt == acc) != -1) != -1)
				{
					throw new Exception("Data permission error");
				}
			}
			else if (p_accounts.FindIndex((string acc) => lstAccount.FindIndex((string elt) => elt == acc) == -1) != -1)
			{
				throw new Exception("Data permission error");
			}
		}

		/// <summary>
		/// Copies one DTSREPORT row into the Delete. RPTTYPE is stored as a number and kept as its
		/// decimal string; RPTVPNAME is trimmed; active is true only for status 1. RPTLASTDELDATE
		/// exists only in the DeleteList query, so only that caller may pass true.
		/// </summary>
		private static void m_FillDelete(Delete p_oDelete, ADODB.Recordset p_oRs, bool bGetLastGenDate = false)
		{
			p_oDelete.elmntid = (long)p_oRs["RPTID"];
			p_oDelete.lastactionuser = p_oRs["RPTUSERCODE"];
			p_oDelete.origin = p_oRs["RPTVPNAME"].Trim();
			p_oDelete.foruser = p_oRs["RPTRUNUSERCODE"];
			p_oDelete.type = ((int)p_oRs["RPTTYPE"]).ToString();
			p_oDelete.name = p_oRs["RPTNAME"];
			p_oDelete.title = p_oRs["RPTTITLE"];
			p_oDelete.active = ((int)p_oRs["RPTSTATUS"] == _STATUS_ACTIF_);
			if (bGetLastGenDate)
			{
				// A NULL last deletion date, which comes from a definition with no job rows, stays
				// null; otherwise the value is parsed from its string form and rewritten as
				// yyyy-MM-dd.
				p_oDelete.lastdeldate = ((!DBNull.Value.Equals(p_oRs["RPTLASTDELDATE"])) ? DateTime.Parse(p_oRs["RPTLASTDELDATE"].ToString()).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : null);
			}
		}

		/// <summary>
		/// Applies one DTSREPORTDATA row to the DeleteData according to RPTDATANAME, reading
		/// TSHORT, TDATETIME or TVARCHAR to match how m_InsertDeleteData stores that name. Short
		/// values become decimal strings and dates become yyyy-MM-dd. A repeated name overwrites
		/// the earlier value except ACCOUNT, and unknown names are ignored.
		/// </summary>
		private static void m_FillDeleteData(DeleteData p_oDeleteData, ADODB.Recordset p_oRs)
		{
			switch ((string)p_oRs["RPTDATANAME"])
			{
			case "IMPPERTYP":
				p_oDeleteData.imppertyp = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "CURIMPPERVAL":
				p_oDeleteData.curimpperval = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "FIXIMPDATEFROM":
				p_oDeleteData.fiximpdatefrom = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				break;
			case "FIXIMPDATETO":
				p_oDeleteData.fiximpdateto = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				break;
			case "CURIMPPERVALOPE":
				p_oDeleteData.curimppervalope = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "FIXIMPDATEFROMOPE":
				p_oDeleteData.fiximpdatefromope = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				break;
			case "FIXIMPDATETOOPE":
				p_oDeleteData.fiximpdatetoope = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				break;
			case "ALLACCOUNTS":
				p_oDeleteData.allaccounts = ((short)p_oRs["TSHORT"]).ToString();
				break;
			// ACCOUNT is the one name stored as several rows; the list is created on the first
			// such row and each row appends one account.
			case "ACCOUNT":
				if (p_oDeleteData.accounts == null)
				{
					p_oDeleteData.accounts = new List<string>();
				}
				p_oDeleteData.accounts.Add(p_oRs["TVARCHAR"]);
				break;
			case "EXECDATEFROM":
				p_oDeleteData.execdatefrom = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				break;
			case "EXECDATETO":
				// EXECDATETO is read from TSHORT, unlike EXECDATETODATE, because
				// m_InsertDeleteData writes it there.
				p_oDeleteData.execdateto = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "EXECDATETODATE":
				p_oDeleteData.execdatetodate = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				break;
			case "EXECDATETONB":
				p_oDeleteData.execdatetonb = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODTYPE":
				p_oDeleteData.periodtype = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODDAY":
				p_oDeleteData.periodday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODDAYNB":
				p_oDeleteData.perioddaynb = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKNB":
				p_oDeleteData.periodweeknb = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKMONDAY":
				p_oDeleteData.periodweekmonday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKTUESDAY":
				p_oDeleteData.periodweektuesday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKWEDNESDAY":
				p_oDeleteData.periodweekwednesday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKTHURSDAY":
				p_oDeleteData.periodweekthursday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKFRIDAY":
				p_oDeleteData.periodweekfriday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKSATURDAY":
				p_oDeleteData.periodweeksaturday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODWEEKSUNDAY":
				p_oDeleteData.periodweeksunday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODMONTH":
				p_oDeleteData.periodmonth = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODMONTHNUMDAY":
				p_oDeleteData.periodmonthnumday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODMONTHNUMNB":
				p_oDeleteData.periodmonthnumnb = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODMONTHRANKPOS":
				p_oDeleteData.periodmonthrankpos = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODMONTHRANKDAY":
				p_oDeleteData.periodmonthrankday = ((short)p_oRs["TSHORT"]).ToString();
				break;
			case "PERIODMONTHRANKNB":
				p_oDeleteData.periodmonthranknb = ((short)p_oRs["TSHORT"]).ToString();
				break;
			}
		}

		/// <summary>
		/// Returns every delete definition of types 201 to 204 that passes the origin filter, each
		/// with a last deletion date taken as the latest DATECREA of its rows in DTSSTMTRPTJOB. An
		/// empty or null account number lists all of them.
		/// </summary>
		public List<Delete> DeleteList(UMAPILib.UMAPIUser p_oLoggedUser, string p_accountnumber)
		{
			List<Delete> list = new List<Delete>();
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("SELECT DTSREPORT.*, (SELECT MAX(DATECREA) FROM DTSSTMTRPTJOB WHERE DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID) AS RPTLASTDELDATE FROM DTSREPORT WHERE RPTTYPE IN (201,202,203,204) AND RPTVPNAME {0}", m_strOriginRights);
				if (!string.IsNullOrEmpty(p_accountnumber))
				{
					// The account filter is a substring match: 123 keeps a definition holding any
					// ACCOUNT value that contains 123, such as FR1234. Only quotes are escaped, so
					// % and _ in the input still act as LIKE wildcards.
					command.CommandText += $" AND EXISTS(SELECT 1 FROM DTSREPORTDATA WHERE DTSREPORTDATA.RPTID = DTSREPORT.RPTID AND RPTDATANAME = N'ACCOUNT' AND TVARCHAR LIKE N'%{m_SqlEscape(p_accountnumber)}%')";
				}

                // C# trick to omit optional parameters
                object affectedRows = System.Reflection.Missing.Value;
                object noParameters = System.Reflection.Missing.Value;

				recordset = command.Execute(out affectedRows, ref noParameters, -1);
				while (!recordset.EOF)
				{
					Delete delete = new Delete();
					// true because this query adds the RPTLASTDELDATE column.
					m_FillDelete(delete, recordset, true);
					list.Add(delete);
					recordset.MoveNext();
				}
				recordset.Close();
				recordset = null;
				command = null;
				connection.Close();
				connection = null;
				return list;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Fills p_oDelete from the row with the given id with no type or origin filter; when no
		/// row exists the object is left as it was and no error is raised.
		/// </summary>
		public void GetDeleteFromElmntid(UMAPILib.UMAPIUser p_oLoggedUser, long p_elmntid, ref Delete p_oDelete)
		{
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("SELECT * FROM DTSREPORT WHERE RPTID = {0}", p_elmntid);

                // C# trick to omit optional parameters
                object affectedRows = System.Reflection.Missing.Value;
                object noParameters = System.Reflection.Missing.Value;

				recordset = command.Execute(out affectedRows, ref noParameters, -1);
				if (!recordset.EOF)
				{
					m_FillDelete(p_oDelete, recordset);
				}
				recordset.Close();
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Finds the row with this name and origin among types 201 to 204 and copies it into
		/// p_oDelete, which is how DeleteCreate learns the id of the row it has just inserted. When
		/// several rows match, the first returned is used; when none match, p_oDelete is unchanged.
		/// </summary>
		private void m_DeleteFindWithName(ADODB.Connection p_oConn, ref Delete p_oDelete)
		{
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			command.ActiveConnection = p_oConn;
			command.CommandText = string.Format("SELECT * FROM DTSREPORT WHERE RPTTYPE IN (201,202,203,204) AND RPTNAME = N'{0}' AND RPTVPNAME = N'{1}'", m_SqlEscape(p_oDelete.name), m_SqlEscape(p_oDelete.origin));

			// C# trick to omit optional arguments
			object affectedRows = null;
			object noParameters = System.Type.Missing;
			recordset = command.Execute(out affectedRows, ref noParameters, -1);
			if (!recordset.EOF)
			{
				m_FillDelete(p_oDelete, recordset);
			}
			recordset.Close();
			command = null;
		}

		/// <summary>
		/// Merges every setting row of the definition into p_oDeleteData. Fields whose names have
		/// no row keep their prior values, and accounts are appended to any existing list, so
		/// callers should pass a fresh object.
		/// </summary>
		public void DeleteGetData(UMAPILib.UMAPIUser p_oLoggedUser, Delete p_oDelete, ref DeleteData p_oDeleteData)
		{
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			ADODB.Recordset recordset = new ADODB.Recordset();
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("SELECT * FROM DTSREPORTDATA WHERE RPTID = {0}", p_oDelete.elmntid);

				// C# trick to omit optional parameters
				object affectedRows = System.Reflection.Missing.Value;
				object noParameters = System.Reflection.Missing.Value;

				recordset = command.Execute(out affectedRows, ref noParameters, -1);
				while (!recordset.EOF)
				{
					m_FillDeleteData(p_oDeleteData, recordset);
					recordset.MoveNext();
				}
				recordset.Close();
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Writes one DTSREPORTDATA row per non-null field, on the caller's connection and so
		/// inside its transaction. Short fields are parsed with the invariant culture, so text
		/// outside -32768 to 32767 or not numeric throws and the caller rolls back; date fields
		/// must be exactly yyyy-MM-dd and are rendered by Schema.SQLDate for the user's workgroup.
		/// Null fields write nothing, which DeleteUpdate relies on.
		/// </summary>
		private void m_InsertDeleteData(UMAPILib.UMAPIUser p_oLoggedUser, ADODB.Connection p_oConn, long p_elmntid, DeleteData p_oDeleteData)
		{
			ADODB.Command command = new ADODB.Command();
			// One command is reused; each block replaces CommandText and binds no parameters.
			object affectedRows = System.Reflection.Missing.Value;
			command.ActiveConnection = p_oConn;

			if (p_oDeleteData.imppertyp != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'IMPPERTYP', {1})", p_elmntid, short.Parse(p_oDeleteData.imppertyp, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.curimpperval != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'CURIMPPERVAL', {1})", p_elmntid, short.Parse(p_oDeleteData.curimpperval, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.fiximpdatefrom != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATEFROM', {1})", p_elmntid, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oDeleteData.fiximpdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.fiximpdateto != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATETO', {1})", p_elmntid, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oDeleteData.fiximpdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.curimppervalope != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'CURIMPPERVALOPE', {1})", p_elmntid, short.Parse(p_oDeleteData.curimppervalope, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.fiximpdatefromope != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATEFROMOPE', {1})", p_elmntid, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oDeleteData.fiximpdatefromope, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.fiximpdatetoope != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATETOOPE', {1})", p_elmntid, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oDeleteData.fiximpdatetoope, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.allaccounts != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'ALLACCOUNTS', {1})", p_elmntid, short.Parse(p_oDeleteData.allaccounts, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.accounts != null)
			{
				// Each account becomes its own ACCOUNT row with quotes escaped; an empty list
				// writes no row.
				int nLastAccount = p_oDeleteData.accounts.Count - 1;
				for (int i = 0; i <= nLastAccount; i++)
				{
					command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'ACCOUNT', N'{1}')", p_elmntid, m_SqlEscape(p_oDeleteData.accounts[i]));

					// C# trick to omit optional parameters
					object noParameters = System.Reflection.Missing.Value;

					command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
			}
			if (p_oDeleteData.execdatefrom != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'EXECDATEFROM', {1})", p_elmntid, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oDeleteData.execdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.execdateto != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'EXECDATETO', {1})", p_elmntid, short.Parse(p_oDeleteData.execdateto, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.execdatetodate != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'EXECDATETODATE', {1})", p_elmntid, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oDeleteData.execdatetodate, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.execdatetonb != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'EXECDATETONB', {1})", p_elmntid, short.Parse(p_oDeleteData.execdatetonb, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodtype != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODTYPE', {1})", p_elmntid, short.Parse(p_oDeleteData.periodtype, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.perioddaynb != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODDAYNB', {1})", p_elmntid, short.Parse(p_oDeleteData.perioddaynb, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweeknb != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKNB', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweeknb, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweekmonday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKMONDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweekmonday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweektuesday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKTUESDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweektuesday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweekwednesday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKWEDNESDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweekwednesday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweekthursday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKTHURSDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweekthursday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweekfriday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKFRIDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweekfriday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweeksaturday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKSATURDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweeksaturday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodweeksunday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKSUNDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodweeksunday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodmonth != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTH', {1})", p_elmntid, short.Parse(p_oDeleteData.periodmonth, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodmonthnumday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHNUMDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodmonthnumday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodmonthnumnb != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHNUMNB', {1})", p_elmntid, short.Parse(p_oDeleteData.periodmonthnumnb, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodmonthrankpos != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKPOS', {1})", p_elmntid, short.Parse(p_oDeleteData.periodmonthrankpos, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodmonthrankday != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKDAY', {1})", p_elmntid, short.Parse(p_oDeleteData.periodmonthrankday, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oDeleteData.periodmonthranknb != null)
			{
				command.CommandText = string.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKNB', {1})", p_elmntid, short.Parse(p_oDeleteData.periodmonthranknb, CultureInfo.InvariantCulture));

				// C# trick to omit optional parameters
				object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
		}

		/// <summary>
		/// Inside one transaction: checks the origin and any accounts, inserts the header, looks it
		/// up again by name and origin to learn its id, writes the setting rows and commits.
		/// RPTUSERCODE records the creator, which the four-eyes rule later compares against. Any
		/// failure rolls back and closes the connection before the exception is raised again.
		/// </summary>
		public void DeleteCreate(UMAPILib.UMAPIUser p_oLoggedUser, ref Delete p_oDelete, DeleteData p_oDeleteData)
		{
			ADODB.Connection connection = new ADODB.Connection();
			object affectedRows = System.Reflection.Missing.Value;
			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				// The transaction starts before the checks, so a permission error leaves nothing
				// written.
				connection.BeginTrans();
				m_CheckOrigin(connection, p_oDelete.origin);
				if (p_oDeleteData.accounts != null)
				{
					m_CheckAccounts(p_oLoggedUser, p_oDeleteData.accounts);
				}
				// Read before the insert because ActivateBankdelete decides the initial status.
				UMAPILib.PasswordPolicyWeb pp = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
				ADODB.Command command = new ADODB.Command();
				command.ActiveConnection = connection;
				command.CommandText = "INSERT INTO DTSREPORT(RPTUSERCODE,RPTRUNUSERCODE,RPTLCID,RPTVPNAME,RPTTYPE,RPTSUBTYPE,RPTNAME,RPTTITLE,RPTFORMAT,RPTSTATUS) VALUES (?,?,?,?,?,?,?,?,?,?)";
				// iParam follows the index of the parameter just appended so that numeric
				// precision and scale land on it.
				int iParam = 0;
				// Parameters bind positionally to the ? marks, so they are appended in the column
				// order of the INSERT; the sizes bound the values to 50 characters for user codes,
				// 128 for the origin, 16 for the name and 80 for the title.
				command.Parameters.Append(command.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTRUNUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oDelete.foruser));
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTLCID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, 1033));
				command.Parameters[iParam].NumericScale = 0;
				command.Parameters[iParam].Precision = 5;
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTVPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oDelete.origin));
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oDelete.type)));
				command.Parameters[iParam].NumericScale = 0;
				command.Parameters[iParam].Precision = 5;
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTSUBTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, 0));
				command.Parameters[iParam].NumericScale = 0;
				command.Parameters[iParam].Precision = 5;
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTNAME", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 16, p_oDelete.name));
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTTITLE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 80, p_oDelete.title));
				iParam++;
				command.Parameters.Append(command.CreateParameter("RPTFORMAT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, 0));
				command.Parameters[iParam].NumericScale = 0;
				command.Parameters[iParam].Precision = 5;
				iParam++;
				// With ActivateBankdelete on, a new definition starts inactive and needs a
				// separate DeleteActivate call; with it off the definition is active at once.
				command.Parameters.Append(command.CreateParameter("STATUS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, pp.ActivateBankdelete ? _STATUS_INACTIF_ : _STATUS_ACTIF_));
				command.Parameters[iParam].NumericScale = 0;
				command.Parameters[iParam].Precision = 1;
				iParam++;

                // C# trick to omit optional parameters
                object noParameters = System.Reflection.Missing.Value;

				command.Execute(out affectedRows, ref noParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				// Runs on the same connection, so the uncommitted insert is visible; the elmntid
				// it fills is the id the setting rows are written under, which assumes name and
				// origin identify one row.
				m_DeleteFindWithName(connection, ref p_oDelete);
				m_InsertDeleteData(p_oLoggedUser, connection, p_oDelete.elmntid, p_oDeleteData);
				connection.CommitTrans();
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.RollbackTrans();
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Inside one transaction: reloads the stored row through the origin filter, checks new
		/// accounts, applies four-eyes, updates the header, clears each setting group whose key
		/// field is set and writes the new non-null settings. Groups whose key field is null keep
		/// their old rows, so a caller can change only the schedule by sending periodtype and its
		/// period fields.
		/// </summary>
		public void DeleteUpdate(UMAPILib.UMAPIUser p_oLoggedUser, Delete p_oOldDelete, Delete p_oNewDelete, DeleteData p_oNewDeleteData)
		{
			ADODB.Connection connection = new ADODB.Connection();
			object affectedRows = System.Reflection.Missing.Value;

			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				connection.BeginTrans();
				// Throws when the id is unknown or its origin is outside the filter; the origin
				// itself is not changed by this method.
				Delete storedDelete = m_GetStoredDelete(connection, p_oOldDelete.elmntid);
				if (p_oNewDeleteData.accounts != null)
				{
					m_CheckAccounts(p_oLoggedUser, p_oNewDeleteData.accounts);
				}
				UMAPILib.PasswordPolicyWeb pp = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
				m_Check4eyes(p_oLoggedUser, storedDelete, pp);
				ADODB.Command command = new ADODB.Command();
				command.ActiveConnection = connection;
				// Each optional column adds both a ? mark here and a parameter below in the same
				// order, because ADO binds them by position; RPTUSERCODE is set to the current
				// user on every update.
				command.CommandText = "UPDATE DTSREPORT SET RPTUSERCODE=?";
				int iParam = 0;
				if (p_oNewDelete.foruser != null)
				{
					command.CommandText += ",RPTRUNUSERCODE=?";
				}
				if (p_oNewDelete.title != null)
				{
					command.CommandText += ",RPTTITLE=?";
				}
				command.CommandText += " WHERE RPTID=?";
				command.Parameters.Append(command.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
				iParam++;
				if (p_oNewDelete.foruser != null)
				{
					command.Parameters.Append(command.CreateParameter("RPTRUNUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oNewDelete.foruser));
					iParam++;
				}
				if (p_oNewDelete.title != null)
				{
					command.Parameters.Append(command.CreateParameter("RPTTITLE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 80, p_oNewDelete.title));
					iParam++;
				}
				// RPTID is bound last to match the WHERE placeholder, as a numeric of precision 16
				// and scale 0.
				command.Parameters.Append(command.CreateParameter("RPTID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oOldDelete.elmntid));
				command.Parameters[iParam].NumericScale = 0;
				command.Parameters[iParam].Precision = 16;
				iParam++;
				// The four-eyes clause adds text but no placeholder, so the parameter count still
				// matches.
				command.CommandText += m_Add4eyesSQL(p_oLoggedUser, pp);
				command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				// imppertyp is the key of the import group: when it is sent, all seven import
				// names are cleared first. Sending another import field without imppertyp inserts
				// its row beside the old one, so changes to this group should include imppertyp.
				if (p_oNewDeleteData.imppertyp != null)
				{
					command.CommandText = string.Format("DELETE FROM DTSREPORTDATA WHERE RPTID = {0} AND RPTDATANAME IN (N'IMPPERTYP', N'CURIMPPERVAL', N'FIXIMPDATEFROM', N'FIXIMPDATETO', N'CURIMPPERVALOPE', N'FIXIMPDATEFROMOPE', N'FIXIMPDATETOOPE')", p_oOldDelete.elmntid);
					command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
				// allaccounts is the key for both ALLACCOUNTS and the ACCOUNT rows; new accounts
				// sent without it are added beside the old ones.
				if (p_oNewDeleteData.allaccounts != null)
				{
					command.CommandText = string.Format("DELETE FROM DTSREPORTDATA WHERE RPTID = {0} AND RPTDATANAME IN (N'ALLACCOUNTS', N'ACCOUNT')", p_oOldDelete.elmntid);
					command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
				if (p_oNewDeleteData.execdatefrom != null)
				{
					command.CommandText = string.Format("DELETE FROM DTSREPORTDATA WHERE RPTID = {0} AND RPTDATANAME = N'EXECDATEFROM'", p_oOldDelete.elmntid);
					command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
				// execdateto is the key for EXECDATETO, EXECDATETODATE and EXECDATETONB.
				if (p_oNewDeleteData.execdateto != null)
				{
					command.CommandText = string.Format("DELETE FROM DTSREPORTDATA WHERE RPTID = {0} AND RPTDATANAME IN (N'EXECDATETO', N'EXECDATETODATE', N'EXECDATETONB')", p_oOldDelete.elmntid);
					command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
				// periodtype is the key for all seventeen period names; example: sending
				// periodtype and periodweekmonday clears every PERIOD row and writes just those
				// two.
				if (p_oNewDeleteData.periodtype != null)
				{
					command.CommandText = string.Format("DELETE FROM DTSREPORTDATA WHERE RPTID = {0} AND RPTDATANAME IN (N'PERIODTYPE', N'PERIODDAY', N'PERIODDAYNB', N'PERIODWEEKNB', N'PERIODWEEKMONDAY', N'PERIODWEEKTUESDAY', N'PERIODWEEKWEDNESDAY', N'PERIODWEEKTHURSDAY', N'PERIODWEEKFRIDAY', N'PERIODWEEKSATURDAY', N'PERIODWEEKSUNDAY', N'PERIODMONTH', N'PERIODMONTHNUMDAY', N'PERIODMONTHNUMNB', N'PERIODMONTHRANKPOS', N'PERIODMONTHRANKDAY', N'PERIODMONTHRANKNB')", p_oOldDelete.elmntid);
					command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
				// New rows use the old id, which m_GetStoredDelete has just confirmed is visible.
				m_InsertDeleteData(p_oLoggedUser, connection, p_oOldDelete.elmntid, p_oNewDeleteData);
				connection.CommitTrans();
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.RollbackTrans();
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Reloads the stored row through the origin filter, applies four-eyes, then deletes the
		/// header row, with no transaction. When the four-eyes clause excludes the row the DELETE
		/// affects nothing and no error is raised.
		/// </summary>
		public void DeleteDel(UMAPILib.UMAPIUser p_oLoggedUser, Delete p_oDelete)
		{
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			object affectedRows = System.Reflection.Missing.Value;

			try
			{
				connection.Open(p_oLoggedUser.ActiveConnection);
				UMAPILib.PasswordPolicyWeb pp = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
				Delete storedDelete = m_GetStoredDelete(connection, p_oDelete.elmntid);
				m_Check4eyes(p_oLoggedUser, storedDelete, pp);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("DELETE FROM DTSREPORT WHERE RPTID = {0}", p_oDelete.elmntid);
				command.CommandText += m_Add4eyesSQL(p_oLoggedUser, pp);
				command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// The policy flag is checked before opening a connection; then visibility and four-eyes
		/// are checked as for deletion. Setting status 1 also writes the activator into
		/// RPTUSERCODE, which makes them the last actor: after U1 creates and U2 activates, U1 may
		/// deactivate and U2 may not while four-eyes is on.
		/// </summary>
		public void DeleteActivate(UMAPILib.UMAPIUser p_oLoggedUser, Delete p_oDelete)
		{
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			object affectedRows = System.Reflection.Missing.Value;
			try
			{
				UMAPILib.PasswordPolicyWeb pp = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
				if (!pp.ActivateBankdelete)
				{
					throw new Exception(_NO_ACTIVATION_MSG_);
				}
				connection.Open(p_oLoggedUser.ActiveConnection);
				Delete storedDelete = m_GetStoredDelete(connection, p_oDelete.elmntid);
				m_Check4eyes(p_oLoggedUser, storedDelete, pp);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("UPDATE DTSREPORT SET RPTSTATUS = {0}, RPTUSERCODE = N'{1}' WHERE RPTID = {2}", _STATUS_ACTIF_, m_SqlEscape(p_oLoggedUser.Code), p_oDelete.elmntid);
				command.CommandText += m_Add4eyesSQL(p_oLoggedUser, pp);
				command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Mirror of DeleteActivate that writes the inactive status; the deactivating user likewise
		/// becomes the last actor for the four-eyes rule.
		/// </summary>
		public void DeleteDeactivate(UMAPILib.UMAPIUser p_oLoggedUser, Delete p_oDelete)
		{
			ADODB.Connection connection = new ADODB.Connection();
			ADODB.Command command = new ADODB.Command();
			object affectedRows = System.Reflection.Missing.Value;
			try
			{
				UMAPILib.PasswordPolicyWeb pp = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
				if (!pp.ActivateBankdelete)
				{
					throw new Exception(_NO_ACTIVATION_MSG_);
				}
				connection.Open(p_oLoggedUser.ActiveConnection);
				Delete storedDelete = m_GetStoredDelete(connection, p_oDelete.elmntid);
				m_Check4eyes(p_oLoggedUser, storedDelete, pp);
				command.ActiveConnection = connection;
				command.CommandText = string.Format("UPDATE DTSREPORT SET RPTSTATUS = {0}, RPTUSERCODE = N'{1}' WHERE RPTID = {2}", _STATUS_INACTIF_, m_SqlEscape(p_oLoggedUser.Code), p_oDelete.elmntid);
				command.CommandText += m_Add4eyesSQL(p_oLoggedUser, pp);
				command.Execute(out affectedRows, System.Reflection.Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				command = null;
				connection.Close();
				connection = null;
			}
			catch (Exception ex)
			{
				if (connection != null && connection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					connection.Close();
				}
				throw ex;
			}
		}

		/// <summary>
		/// Header fields of one definition: elmntid is RPTID, lastactionuser is RPTUSERCODE, origin
		/// is RPTVPNAME, foruser is RPTRUNUSERCODE and type holds RPTTYPE as a decimal string that
		/// DeleteCreate parses with int.Parse. lastdeldate is filled only by DeleteList, as
		/// yyyy-MM-dd or null.
		/// </summary>
		public class Delete
		{
			public long elmntid;

			public string lastactionuser;

			public string origin;

			public string foruser;

			public string type;

			public string name;

			public string title;

			public bool active;

			public string lastdeldate;
		}

		/// <summary>
		/// One field per DTSREPORTDATA name; null means no row for that name, both on read and on
		/// write. Short-valued fields hold decimal strings that must fit a short, and date fields
		/// hold yyyy-MM-dd text.
		/// </summary>
		public class DeleteData
		{
			public string imppertyp;

			public string curimpperval;

			public string fiximpdatefrom;

			public string fiximpdateto;

			public string curimppervalope;

			public string fiximpdatefromope;

			public string fiximpdatetoope;

			public string allaccounts;

			/// <summary>
			/// Holds the values of the ACCOUNT rows, one entry per row; null when the definition
			/// has none.
			/// </summary>
			public List<string> accounts;

			public string execdatefrom;

			public string execdateto;

			public string execdatetodate;

			public string execdatetonb;

			public string periodtype;

			public string periodday;

			public string perioddaynb;

			public string periodweeknb;

			public string periodweekmonday;

			public string periodweektuesday;

			public string periodweekwednesday;

			public string periodweekthursday;

			public string periodweekfriday;

			public string periodweeksaturday;

			public string periodweeksunday;

			public string periodmonth;

			public string periodmonthnumday;

			public string periodmonthnumnb;

			public string periodmonthrankpos;

			public string periodmonthrankday;

			public string periodmonthranknb;
		}
	}
}

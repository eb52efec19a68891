/*
 * Builds and enforces per-user data permissions for a bank statement export widget over ADO
 * connections. The constructor turns either the user's profiles (SELFWORKING) or a named XML model
 * into three SQL fragments: an origin filter, an account query and a bank query. OriginList,
 * AccountList and BankList run those fragments on a fresh connection opened from the user's
 * ActiveConnection string. The private checks then compare requested origins and accounts against
 * them, and throw "Data permission error" on a mismatch. The four-eyes helpers stop the user who
 * last acted on an export from acting on it again, or from seeing it.
 */
using ADODB;
using System;
using System.Collections.Generic;
using UMAPILib;

namespace DALLEMEX
{
  public partial class EXPORTSTMT
  {
    public const string _NO_ACTIVATION_MSG_ = "Activation is disabled";
    public const string _4EYES_ERROR_MSG_ = "4 eyes error";

    /// <summary>
    /// Values of DTSREPORT.RPTSTATUS; CountInactive counts rows holding _STATUS_INACTIF_.
    /// </summary>
    public const int _STATUS_INACTIF_ = 0;
    public const int _STATUS_ACTIF_ = 1;

    public string DsnFi { get; set; }

    /// <summary>
    /// Returns a comma-separated list of quoted, escaped profile codes for an SQL IN clause, e.g.
    /// profiles A and B give "N'A',N'B'". When p_ForUser is null the logged user's own profiles are
    /// used. Otherwise that user is loaded through UMAPIUsers with the logged user's workgroup info
    /// and database.
    /// </summary>
    private string m_getProfilesList(UMAPIUser p_oLoggedUser, string p_ForUser)
    {
      string strReturn = "";
      int iCount = 0;

      if (p_ForUser == null)
      {
        iCount = p_oLoggedUser.Profiles.Count;
        for (int i = 0; i < iCount; i++)
        {
          if (i != 0)
            strReturn += ",";
          strReturn += "N'" + m_SqlText(p_oLoggedUser.Profiles[i].Code) + "'";
        }
      }
      else
      {
        UMAPIUser oCurrentForUser = new UMAPIUser();
        UMAPIUsers oCurrentForUserList = new UMAPIUsers();

        oCurrentForUserList.CopyWorkgroupInfos(p_oLoggedUser);
        oCurrentForUserList.OpenSingleUser(p_oLoggedUser.Database, p_oLoggedUser, p_ForUser);
        // Takes the first loaded entry, so p_ForUser must name an existing user.
        oCurrentForUser = (UMAPIUser)oCurrentForUserList[0];
        oCurrentForUser.CopyWorkgroupInfos(oCurrentForUserList);

        iCount = oCurrentForUser.Profiles.Count;
        for (int i = 0; i < iCount; i++)
        {
          if (strReturn != "")
            strReturn += ",";
          strReturn += "N'" + m_SqlText(oCurrentForUser.Profiles[i].Code) + "'";
        }
      }

      // With no profiles, "N''" keeps the IN clause valid and makes it match only an empty code.
      return (iCount == 0 ? "N''" : strReturn);
    }

    /// <summary>
    /// Escapes a value for a single-quoted SQL literal by doubling quotes, so O'X becomes O''X;
    /// null becomes an empty string.
    /// </summary>
    private static string m_SqlText(string p_value)
    {
      return (p_value ?? "").Replace("'", "''");
    }

    // model = SELFWORKING | others
    // With others we search in the xml file /widgets/widget[@n = "BKEXPORT"]/model[@m = p_strWidgetProfile] and its children (account list, bank list) and replace text ($INITCATALOG$ & $UMUSER$)
    public EXPORTSTMT(System.Xml.XPath.XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPIUser p_oLoggedUser, string p_foruser = null)
    {
      // Debug is a field that starts false, so this only prints if the field's initial value
      // changes.
      if (Debug)
        Console.WriteLine("Widgets BKEXPORT is working with " + p_strWidgetProfile + " profile.");

      if (p_strWidgetProfile == "SELFWORKING")
      {
        string strSelectProfileList = m_getProfilesList(p_oLoggedUser, p_foruser);

        // In SELFWORKING the profile tables act as exclusion lists for origins: any origin listed
        // for one of the profiles is filtered out.
        m_strOriginRights = string.Format(" NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) ", strSelectProfileList);
        m_strAccountList = string.Format("SELECT COMPTE AS UCMPT FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN ({0})", strSelectProfileList);
        m_strBankList = string.Format("SELECT VPNAME AS BIC FROM UM_PROFILES_BANK WHERE PROFILE_CODE IN ({0})", strSelectProfileList);
      }
      else
      {
        System.Xml.XPath.XPathNavigator objNavModel = null;
        // Takes the first model whose m attribute equals the profile name; no match ends in the
        // exception below.
        foreach (System.Xml.XPath.XPathNavigator objNavCandidate in p_objNavXmlWidget.Select("/widgets/widget[@n = 'BKEXPORT']/model"))
        {
          if (objNavCandidate.GetAttribute("m", "") == p_strWidgetProfile)
          {
            objNavModel = objNavCandidate.Clone();
            break;
          }
        }

        if (objNavModel != null)
        {
          // In model mode the origin filter allows only an origin named exactly like the profile.
          m_strOriginRights = " IN ('" + m_SqlText(p_strWidgetProfile) + "') ";
          // The model stores its account query as base64 UTF-8 SQL, with an ora or sql variant
          // chosen by the connection type. $UMUSER$ becomes the for-user when one is given,
          // otherwise the logged user.
          m_strAccountList = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(objNavModel.SelectSingleNode("security/account/" + (p_oLoggedUser.IsOracleConnection() ? "ora" : "sql")).Value.ToString()));
          m_strAccountList = m_strAccountList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
          m_strAccountList = m_strAccountList.Replace("$UMUSER$", m_SqlText(p_foruser == null ? p_oLoggedUser.Code : p_foruser));

          // The bank query variant is chosen by whether the catalog text starts with a double
          // quote, not by the connection type. Its $UMUSER$ is always the logged user.
          if (p_strWidgetInitCatalog.StartsWith("\""))
          {
            m_strBankList = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(objNavModel.SelectSingleNode("data/bank/ora").Value.ToString()));
            m_strBankList = m_strBankList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
            m_strBankList = m_strBankList.Replace("$UMUSER$", m_SqlText(p_oLoggedUser.Code));
          }
          else
          {
            m_strBankList = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(objNavModel.SelectSingleNode("data/bank/sql").Value.ToString()));
            m_strBankList = m_strBankList.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
            m_strBankList = m_strBankList.Replace("$UMUSER$", m_SqlText(p_oLoggedUser.Code));
          }
        }
        else
        {
          throw new System.Exception("unknown widget model.");
        }
      }
    }

    public bool Debug = false;
    /// <summary>
    /// SQL condition appended after "VPNAME" in OriginList and m_CheckOrigin, e.g. " IN ('P') ".
    /// </summary>
    private string m_strOriginRights = "";
    /// <summary>
    /// Full query whose result column must be named UCMPT, because AccountList reads that field.
    /// </summary>
    private string m_strAccountList = "";
    /// <summary>
    /// Full query whose result column must be named BIC, because BankList reads that field.
    /// </summary>
    private string m_strBankList = "";

    /// <summary>
    /// Returns the trimmed names of type-1000 parties allowed by the origin filter, in ascending
    /// order. The pattern is shared by the list methods below: open a connection per call, read
    /// every row, and close it. On failure the connection is closed if still open and the exception
    /// is rethrown.
    /// </summary>
    public List<string> OriginList(UMAPIUser p_oLoggedUser)
    {
      List<string> lstReturn = new List<string>();

      Connection objConn = new Connection();
      Command objCommand = new Command();
      Recordset objRecordSet = new Recordset();

      try
      {
        objConn.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
        objCommand.ActiveConnection = objConn;
        objCommand.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME {0} ORDER BY VPNAME ASC", m_strOriginRights);
        objRecordSet = objCommand.Execute();

        while (!objRecordSet.EOF)
        {
          lstReturn.Add(objRecordSet.Fields["VPNAME"].Value.ToString().Trim());
          objRecordSet.MoveNext();
        }

        objCommand = null;

        objConn.Close();
        objConn = null;
      }
      catch (Exception Ex)
      {
        if (objConn != null)
          if (objConn.State == (int)ObjectStateEnum.adStateOpen)
            objConn.Close();

        throw Ex;
      }

      return lstReturn;
    }

    /// <summary>
    /// Returns all user codes from UM_USERS except those matching the LIKE pattern 'SRVC_%', in
    /// ascending order.
    /// </summary>
    public List<string> UserList(UMAPIUser p_oLoggedUser)
    {
      List<string> lstReturn = new List<string>();

      Connection objConn = new Connection();
      Command objCommand = new Command();
      Recordset objRecordSet = new Recordset();

      try
      {
        objConn.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
        objCommand.ActiveConnection = objConn;
        objCommand.CommandText = string.Format("SELECT USER_CODE FROM UM_USERS WHERE USER_CODE NOT LIKE 'SRVC_%' ORDER BY USER_CODE ASC");
        objRecordSet = objCommand.Execute();

        while (!objRecordSet.EOF)
        {
          lstReturn.Add(objRecordSet.Fields["USER_CODE"].Value);
          objRecordSet.MoveNext();
        }

        objCommand = null;

        objConn.Close();
        objConn = null;
      }
      catch (Exception Ex)
      {
        if (objConn != null)
          if (objConn.State == (int)ObjectStateEnum.adStateOpen)
            objConn.Close();

        throw Ex;
      }

      return lstReturn;
    }

    /// <summary>
    /// Runs the account query built by the constructor and returns the trimmed UCMPT values.
    /// </summary>
    public List<string> AccountList(UMAPIUser p_oLoggedUser)
    {
      List<string> lstReturn = new List<string>();

      Connection objConn = new Connection();
      Command objCommand = new Command();
      Recordset objRecordSet = new Recordset();

      try
      {
        objConn.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
        objCommand.ActiveConnection = objConn;
        objCommand.CommandText = string.Format(m_strAccountList);
        objRecordSet = objCommand.Execute();

        while (!objRecordSet.EOF)
        {
          lstReturn.Add(objRecordSet.Fields["UCMPT"].Value.ToString().Trim());
          objRecordSet.MoveNext();
        }

        objCommand = null;

        objConn.Close();
        objConn = null;
      }
      catch (Exception Ex)
      {
        if (objConn != null)
          if (objConn.State == (int)ObjectStateEnum.adStateOpen)
            objConn.Close();

        throw Ex;
      }

      return lstReturn;
    }

    /// <summary>
    /// Runs the bank query built by the constructor and returns the trimmed BIC values.
    /// </summary>
    public List<string> BankList(UMAPIUser p_oLoggedUser)
    {
      List<string> lstReturn = new List<string>();

      Connection objConn = new Connection();
      Command objCommand = new Command();
      Recordset objRecordSet = new Recordset();

      try
      {
        objConn.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
        objCommand.ActiveConnection = objConn;
        objCommand.CommandText = string.Format(m_strBankList);
        objRecordSet = objCommand.Execute();

        while (!objRecordSet.EOF)
        {
          lstReturn.Add(objRecordSet.Fields["BIC"].Value.ToString().Trim());
          objRecordSet.MoveNext();
        }

        objCommand = null;

        objConn.Close();
        objConn = null;
      }
      catch (Exception Ex)
      {
        if (objConn != null)
          if (objConn.State == (int)ObjectStateEnum.adStateOpen)
            objConn.Close();

        throw Ex;
      }

      return lstReturn;
    }

    /// <summary>
    /// Counts reports of types 101 to 104 whose status is _STATUS_INACTIF_, using a positional
    /// numeric parameter. It returns 0 when the query gives no row.
    /// </summary>
    public static int CountInactive(UMAPIUser p_oLoggedUser)
    {
      Connection objConn = new Connection();
      Command objCommand = new Command();
      Recordset objRecordSet = new Recordset();
      int iRecordCount = 0;

      try
      {
        objConn.Open(p_oLoggedUser.ActiveConnection, "", "", (int)ConnectOptionEnum.adConnectUnspecified);
        objCommand.ActiveConnection = objConn;
        objCommand.CommandText = "SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE IN (101,102,103,104) AND RPTSTATUS=?";

        int iCmdParameterIndex = 0;
        objCommand.Parameters.Append(objCommand.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, _STATUS_INACTIF_));
        // The index follows the parameter just appended, so that its scale and precision can be
        // set.
        objCommand.Parameters[iCmdParameterIndex].NumericScale = 0;
        objCommand.Parameters[iCmdParameterIndex].Precision = 1;
        iCmdParameterIndex++;

        objRecordSet = objCommand.Execute();

        if (!objRecordSet.EOF)
          iRecordCount = (int)objRecordSet[0];

        objCommand = null;

        objConn.Close();
        objConn = null;
      }
      catch (Exception Ex)
      {
        if (objConn != null)
          if (objConn.State == (int)ObjectStateEnum.adStateOpen)
            objConn.Close();

        throw Ex;
      }

      return iRecordCount;
    }

    /// <summary>
    /// Under the four-eyes policy, rejects an action on an export whose last action was by the same
    /// user.
    /// </summary>
    private static void m_Check4eyes(UMAPIUser p_oLoggedUser, EXPORTSTMT.Export p_oExport, PasswordPolicyWeb p_pp)
    {
      // 4 Eyes
      if (p_pp.FourEyesBankexport)
        if (p_oLoggedUser.Code == p_oExport.lastactionuser)
          throw new System.Exception(_4EYES_ERROR_MSG_);
    }

    /// <summary>
    /// Gives a WHERE fragment that hides reports created by the logged user when four-eyes is on,
    /// e.g. user O'NEIL gives " AND RPTUSERCODE &lt;&gt; N'O''NEIL'". It gives an empty string when
    /// four-eyes is off.
    /// </summary>
    private static string m_Add4eyesSQL(UMAPIUser p_oLoggedUser, PasswordPolicyWeb p_pp)
    {
      // 4 Eyes SQL
      return (p_pp.FourEyesBankexport ? string.Format(" AND RPTUSERCODE <> N'{0}'", (p_oLoggedUser.Code ?? "").Replace("'", "''")) : "");
    }

    /// <summary>
    /// Checks that p_origin is a type-1000 party that passes the origin filter, and throws if not.
    /// It runs on the caller's open connection and neither opens nor closes it.
    /// </summary>
    private void m_CheckOrigin(ADODB.Connection p_oConn, string p_origin)
    {
      Command objCommand = new Command();
      Recordset objRecordset = new Recordset();
      string strOrigin = p_origin ?? "";
      // Origin
      objCommand.ActiveConnection = p_oConn;
      objCommand.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME = ? AND VPNAME {0} ", m_strOriginRights);
      // The declared size is kept at least 1 so that an empty origin still gives a valid
      // variable-length parameter.
      objCommand.Parameters.Append(objCommand.CreateParameter("ORIGIN", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, strOrigin.Length), strOrigin));
      objRecordset = objCommand.Execute();
      if (objRecordset.EOF)
        throw new Exception("Data permission error");
    }


    /// <summary>
    /// Rules depend on the kind of account query. A profile-table query (SELFWORKING) lists
    /// excluded accounts, so any requested account found there throws. A model query lists allowed
    /// accounts, so any requested account missing from it throws. An empty p_accounts always
    /// passes.
    /// </summary>
    private void m_CheckAccounts(UMAPIUser p_oLoggedUser, List<string> p_accounts)
    {
      List<string> lstAccount = AccountList(p_oLoggedUser);
      if (m_strAccountList.Contains("UM_PROFILES_ACCOUNT"))
      {
        if (p_accounts.FindIndex(acc => lstAccount.FindIndex(elt => elt == acc) != -1) != -1)
          throw new Exception("Data permission error");
      }
      else
      {
        if (p_accounts.FindIndex(acc => lstAccount.FindIndex(elt => elt == acc) == -1) != -1)
          throw new Exception("Data permission error");
      }
    }
  }
}

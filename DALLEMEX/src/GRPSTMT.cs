/*
 * Manages named groups stored in DTSGROUP, with their member values in DTSGROUP_ELEMT, over ADODB
 * connections opened from DsnFi. The constructor reads four base64-encoded queries from the
 * BKGROUP widget model and picks the Oracle or SQL variants. GroupListTypeData and GroupGetData
 * wrap those queries to offer candidate values or to resolve a group's members. GroupList pages
 * through the groups a user can see, while GroupCreate, GroupUpdate and GroupDelete change groups
 * inside one transaction per call. GroupImportBatch streams groups from a JSON file, checks each
 * with m_CtrlGroup, commits each on its own and writes a JSON report through m_GenRpt. DsnFi must
 * be assigned before any data method runs, since the constructor does not set it.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.IO;
using ADODB;
using UMAPILib;
using System.Text;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;
using DTSCOMMONPAY.SERVEROBRLib;

namespace DALLEMEX
{
    /// <summary>
    /// Holds the query text built by the constructor and offers the group operations. The data
    /// methods create their own connection on each call, so no connection is kept between calls.
    /// </summary>
    public class GRPSTMT
    {
        /// <summary>
        /// Connection string passed to ADODB Connection.Open by every data method. The constructor
        /// never sets it, so callers assign it after construction and before the first query.
        /// </summary>
        public string DsnFi { get ; set; }

        // Define global variable
        public bool Debug = false;
        /// <summary>
        /// Decoded query text from the model's data/account node, with $INITCATALOG$ and $UMUSER$
        /// already replaced. Callers wrap it as a subquery named T and read the KEY, BIC, COMPANY,
        /// BANK and DEVISE columns of its rows.
        /// </summary>
        String m_strCpteData = "";
        /// <summary>
        /// Decoded query from data/bank. Its rows are read through the BIC column only.
        /// </summary>
        String m_strBankData = "";
        /// <summary>
        /// Decoded query from data/bankname. Its KEY and NAME columns fill the filterbank choices.
        /// </summary>
        String m_strBankNameData = "";
        /// <summary>
        /// Decoded query from data/company. It is read through KEY and NAME, both for candidate
        /// lists and for resolving the members of subtype-0 groups.
        /// </summary>
        String m_strCompanyData = "";

        // SQL field
        String m_strSqlFieldBegin = "";
        /// <summary>
        /// Quote pair placed around the KEY column name in wrapped queries. It is "[" and "]" on
        /// the SQL branch and stays empty on the Oracle branch, which gives [KEY] or plain KEY.
        /// </summary>
        String m_strSqlFieldEnd = "";

        public class GrpImpBatch
        {
            public string name { get; set; }
            public int type { get; set; } = -1;
            public int subtype { get; set; } = -1;
            public string description { get; set; }
            public int @public { get; set; } = -1;
            public string owner { get; set; }
            /// <summary>
            /// Created when the element array opens. It stays null if the group has no element key,
            /// and m_CtrlGroup rejects that case.
            /// </summary>
            public List<string> element { get; set; }

        }
        /// <summary>
        /// Loads the BKGROUP model that matches p_strWidgetProfile and fills the four query fields,
        /// or throws when no such model exists. If the model exists but lacks one of the query
        /// nodes read below, SelectSingleNode returns null, reading its Value throws, and
        /// construction fails.
        /// </summary>
        public GRPSTMT(
                        XPathNavigator p_objNavXmlWidget,
                        string p_strWidgetProfile,
                        string p_strWidgetInitCatalog,
                        UMAPIUser p_oLoggedUser
                       )
        {   
            if (Debug) Console.WriteLine("Widgets BKGROUP is working with " + p_strWidgetProfile + " profile.");

            // The profile is inserted into the XPath as a quoted literal, so for profile P1 the
            // path ends in model[@m = 'P1'].
            XPathNavigator objNavBkGroup = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKGROUP']/model[@m = '" + p_strWidgetProfile + "']");
            if (objNavBkGroup != null)
            {
                // An initial catalog that starts with a double quote, or an Oracle connection,
                // selects the "ora" query variants from the widget model. Otherwise the "sql"
                // variants are read, which also turn on bracket quoting of the KEY column.
                if(p_strWidgetInitCatalog.StartsWith("\"") || p_oLoggedUser.IsOracleConnection())
                {
                    // Each query is stored base64-encoded in the model. It is decoded as UTF-8,
                    // and then every occurrence of $INITCATALOG$ and $UMUSER$ is replaced by the
                    // catalog and the logged user's code.
                    m_strCpteData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/account/ora").Value.ToString()));
                    m_strCpteData = m_strCpteData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCpteData = m_strCpteData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strBankData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/bank/ora").Value.ToString()));
                    m_strBankData = m_strBankData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strBankData = m_strBankData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strCompanyData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/company/ora").Value.ToString()));
                    m_strCompanyData = m_strCompanyData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCompanyData = m_strCompanyData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strBankNameData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/bankname/ora").Value.ToString()));
                    m_strBankNameData = m_strBankNameData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strBankNameData = m_strBankNameData.Replace("$UMUSER$", p_oLoggedUser.Code);
                }
                else
                {
                    m_strCpteData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/account/sql").Value.ToString()));
                    m_strCpteData = m_strCpteData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCpteData = m_strCpteData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strBankData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/bank/sql").Value.ToString()));
                    m_strBankData = m_strBankData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strBankData = m_strBankData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strCompanyData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/company/sql").Value.ToString()));
                    m_strCompanyData = m_strCompanyData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strCompanyData = m_strCompanyData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strBankNameData = Encoding.UTF8.GetString(Convert.FromBase64String(objNavBkGroup.SelectSingleNode("data/bankname/sql").Value.ToString()));
                    m_strBankNameData = m_strBankNameData.Replace("$INITCATALOG$", p_strWidgetInitCatalog);
                    m_strBankNameData = m_strBankNameData.Replace("$UMUSER$", p_oLoggedUser.Code);

                    m_strSqlFieldBegin = "[";
                    m_strSqlFieldEnd = "]";
                }
            }
            else
            {
                // Construction stops here, so no instance exists without its query fields.
                throw new Exception("unknown widget model.");
            }
        }

        /// <summary>
        /// Input to GroupList. sortedcolumn and sortorder are upper-cased and must not be null.
        /// currentpage counts from 1 and, together with pagesize, selects the row window. usercode
        /// binds the owner placeholder.
        /// </summary>
        public class GrpListParams {
            public String sortedcolumn;
            public String sortorder;
            public int pagesize;
            public int currentpage;
            public String usercode;
            public GrpListFilter filter; // optional
        }

        /// <summary>
        /// Each field narrows the list only when it is set. grppublic or grpprivate equal to "1"
        /// adds a public or a private condition; grptype must parse as an integer subtype; grpname
        /// is matched as a substring. Setting both grppublic and grpprivate to "1" combines
        /// opposite conditions and returns no rows.
        /// </summary>
        public class GrpListFilter
        {
            public String grptype;
            public String grpname;
            public String grppublic;
            public String grpprivate;
        }

        /// <summary>
        /// One row of GroupList output, with every value carried as text. grptype holds GRPSUBTYPE
        /// and grpnbrelmnt holds the member count.
        /// </summary>
        public class GrpList
        {
            public String grpname;
            public String grptype;
            public String grpdesc;
            public String grppub;
            public String grpowner;
            public String grpnbrelmnt;
        }
        /// <summary>
        /// Returns one page of type-0 groups that the user owns or that are public, and sets
        /// p_itotalRecords to the filtered count before paging. Two queries run on the same
        /// command: a COUNT with the filter, then a ROW_NUMBER query built on the same WHERE text.
        /// p_itotalRecords keeps its passed value if the count query yields no row.
        /// </summary>
        public List<GrpList> GroupList(GrpListParams p_oGrpListParams, ref int p_itotalRecords)
        {
            List<GrpList> _oRet = new List<GrpList>();

            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            ADODB.Recordset l_SqlRcd = null;
            object l_objRetCount;

            string strWhere = "";

            try
            {
                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                // get data total
                strWhere = " WHERE (DTSGROUP.GRPOWNER = ? OR DTSGROUP.GRPPUBLIC = 1) AND DTSGROUP.GRPTYPE = 0 ";
                // The only placeholder is the owner ? inside strWhere. strWhere appears once in
                // each of the two queries, so the single parameter appended below serves both.
                if (p_oGrpListParams.filter != null){
                    if (p_oGrpListParams.filter.grppublic != null && p_oGrpListParams.filter.grppublic == "1")
                        strWhere += " AND DTSGROUP.GRPPUBLIC = 1 ";
                    if (p_oGrpListParams.filter.grpprivate != null && p_oGrpListParams.filter.grpprivate == "1")
                        strWhere += " AND DTSGROUP.GRPPUBLIC = 0 ";
                    // grptype is parsed as an invariant integer and written back as text, so "2"
                    // adds GRPSUBTYPE = 2. A non-numeric value throws FormatException, which the
                    // catch rethrows as its message.
                    if (p_oGrpListParams.filter.grptype != null)
                        strWhere += " AND DTSGROUP.GRPSUBTYPE = " + int.Parse(p_oGrpListParams.filter.grptype, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                    // The name can match anywhere in GRPNAME. Single quotes are doubled, so O'X is
                    // written as '%O''X%' inside the literal.
                    if (!string.IsNullOrWhiteSpace(p_oGrpListParams.filter.grpname))
                        strWhere += " AND DTSGROUP.GRPNAME like '%" + p_oGrpListParams.filter.grpname.Replace("'","''") + "%'";
                }

                l_SqlCmd.CommandText = "SELECT COUNT(*) AS GRPCOUNT FROM DTSGROUP " + strWhere;
                // Appended once and left in place, because the paged query below contains the same
                // ? and reuses this value. Deleting it between the two executes would leave that
                // placeholder unbound.
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oGrpListParams.usercode));
                l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
                if (!l_SqlRcd.EOF){
                    // The value is unboxed straight to int, so the provider must return COUNT(*)
                    // as a 32-bit integer.
                    p_itotalRecords = (int)l_SqlRcd["GRPCOUNT"];
                }
                l_SqlRcd.Close();
                l_SqlRcd = null;

                // ToUpper runs before validation, so values such as "grpname" and "asc" are
                // accepted. A null sortedcolumn or sortorder throws here.
                string strSortColumn = p_oGrpListParams.sortedcolumn.ToUpper();
                string strSortOrder = p_oGrpListParams.sortorder.ToUpper();
                // The column must be one of these seven names, and the order must be empty, ASC or
                // DESC. These are the only caller values concatenated into ORDER BY, so anything
                // else stops before the query is built.
                if (Array.IndexOf(new string[] { "GRPELMNTNAME", "GRPNAME", "GRPSUBTYPE", "GRPDESC", "GRPPUBLIC", "GRPOWNER", "GRPELMNTCOUNT" }, strSortColumn) < 0
                    || (strSortOrder != "" && strSortOrder != "ASC" && strSortOrder != "DESC"))
                    throw new Exception("INVALID SORT PARAMETERS.");
                
                // The inner query LEFT JOINs groups to their members and groups by the member
                // table's GRPNAME, so COUNT(*) gives the member count. A group with no members
                // still yields one joined row with a NULL member name and a COUNT(*) of 1, and the
                // CASE turns that into 0; a group with three members gives 3. ROW_NUMBER numbers
                // the rows in the chosen order, and BETWEEN keeps the page: currentpage 2 with
                // pagesize 10 keeps rows 11 to 20.
                l_SqlCmd.CommandText = "SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY T." + strSortColumn + " " + strSortOrder + ") SQLROWNUM, " +
                                                            " T.GRPNAME, T.GRPSUBTYPE, T.GRPDESC, T.GRPPUBLIC, T.GRPOWNER, " +
                                                            " CASE WHEN T.GRPELMNTNAME IS NULL THEN 0 ELSE T.GRPELMNTCOUNT END AS GRPELMNTCOUNT " +
                                       "from(" +
                                            "SELECT DTSGROUP_ELEMT.GRPNAME AS GRPELMNTNAME, " +
                                                "DTSGROUP.GRPNAME, DTSGROUP.GRPSUBTYPE, DTSGROUP.GRPDESC, DTSGROUP.GRPPUBLIC, DTSGROUP.GRPOWNER, " +
                                                "COUNT(*) AS GRPELMNTCOUNT " +
                                            "FROM DTSGROUP LEFT OUTER JOIN DTSGROUP_ELEMT ON DTSGROUP.GRPNAME = DTSGROUP_ELEMT.GRPNAME " +
                                            strWhere +
                                            " GROUP BY DTSGROUP_ELEMT.GRPNAME, " +
                                                     "DTSGROUP.GRPNAME, DTSGROUP.GRPSUBTYPE, DTSGROUP.GRPDESC, DTSGROUP.GRPPUBLIC, DTSGROUP.GRPOWNER) T " +
                                      ") TAB " +
                                       " WHERE TAB.SQLROWNUM BETWEEN " + ((p_oGrpListParams.currentpage - 1) * p_oGrpListParams.pagesize + 1).ToString() +
                                       " AND " + (p_oGrpListParams.currentpage * p_oGrpListParams.pagesize).ToString();
                l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
                // The returned list holds at most pagesize entries, one per group on the page.
                while (!l_SqlRcd.EOF)
                {
                    GrpList r_GrpListData = new GrpList();
                    r_GrpListData.grpname = l_SqlRcd["GRPNAME"].ToString();
                    r_GrpListData.grptype = l_SqlRcd["GRPSUBTYPE"].ToString();
                    // A NULL GRPDESC becomes an empty string, and other text is trimmed. The
                    // remaining columns are taken with ToString, so numbers arrive in their text
                    // form.
                    r_GrpListData.grpdesc = DBNull.Value.Equals(l_SqlRcd["GRPDESC"]) ? "" : ((string)l_SqlRcd["GRPDESC"]).Trim();      
                    r_GrpListData.grppub = l_SqlRcd["GRPPUBLIC"].ToString();
                    r_GrpListData.grpowner = l_SqlRcd["GRPOWNER"].ToString();
                    r_GrpListData.grpnbrelmnt = l_SqlRcd["GRPELMNTCOUNT"].ToString() ;
                    _oRet.Add(r_GrpListData);
                    l_SqlRcd.MoveNext();
                }
                l_SqlRcd.Close();
                l_SqlRcd = null;

                l_SqlCmd = null;

                l_SqlConn.Close();
                l_SqlConn = null;
            }
            catch (Exception Ex)
            {
                // On failure, the open recordset and connection are closed. Then a new Exception
                // carrying only the original message is thrown, so the original type and stack
                // trace reach the caller only through the Debug output.
                if (Debug) Console.WriteLine("GroupList error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlRcd != null) { if (l_SqlRcd.State == (int)ADODB.ObjectStateEnum.adStateOpen) { l_SqlRcd.Close(); l_SqlRcd = null; } }
                if (l_SqlConn != null) { if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) l_SqlConn.Close(); }
                throw new Exception(Ex.Message);
            }

            return _oRet;
        }

        /// <summary>
        /// One choice in a filter list: key is the value to filter on and val is its label. Each
        /// list built here starts with a "*" entry for both.
        /// </summary>
        public class GrpListTypeDataFilterElmnt
        {
            public String key;
            public String val;
        }
        /// <summary>
        /// Filter choices returned by reference from GroupListTypeData. The three lists are filled
        /// only when data type 2 is requested.
        /// </summary>
        public class GrpListTypeDataFilter
        {
            public List<GrpListTypeDataFilterElmnt> filtercompany;
            public List<GrpListTypeDataFilterElmnt> filterbank;
            public List<GrpListTypeDataFilterElmnt> filtercurrency;
        }

        /// <summary>
        /// One candidate row. Only the fields for the requested type are set: the company_ fields
        /// for type 0, bank_key for type 1 and the cpte_ fields for type 2; the others stay null.
        /// </summary>
        public class GrpListTypeData
        {
            public String company_key;
            public String company_name;

            public String bank_key;

            public String cpte_key;
            public String cpte_bic;
            public String cpte_company;
            public String cpte_bank;
            public String cpte_currency;
        }

        /// <summary>
        /// Lists the rows that the company (0), bank (1) or account (2) query produces, dropping
        /// rows whose key is blank; any other type throws. When a group name is given, values
        /// already stored as members of that group are left out, so only values that can still be
        /// added are offered. For type 2 it also fills p_oDataFilter, which must then not be null.
        /// </summary>
        public List<GrpListTypeData> GroupListTypeData(
                                        int p_iTypeData,
                                        string p_strGrpName,
                                        ref GrpListTypeDataFilter p_oDataFilter,
                                        string p_strLang
                                        )
        {
            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            ADODB.Recordset l_SqlRcd = null;
            object l_objRetCount;

            List<GrpListTypeData> _oRet = new List<GrpListTypeData>();

            try
            {
                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                if (p_iTypeData == 0)
                {
                    if (String.IsNullOrEmpty(p_strGrpName))
                        l_SqlCmd.CommandText = m_strCompanyData;
                    else
                    {
                        // The configured query is wrapped as T, and KEY is right-trimmed before
                        // the comparison with TVARCHAR. A key returned as 'C1  ' is therefore
                        // excluded when 'C1' is a member. The column name uses the quote pair
                        // chosen in the constructor.
                        l_SqlCmd.CommandText = "SELECT * FROM (" + m_strCompanyData + ") T " +
                                                        "WHERE RTRIM(T." + m_strSqlFieldBegin + "KEY" + m_strSqlFieldEnd + ") " +
                                                        "NOT IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE GRPNAME = ?)";
                        // Binds the single ? in the NOT IN subquery, sized for names of up to 128
                        // characters.
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strGrpName));
                    }
                }
                else if (p_iTypeData == 1)
                {
                    if (String.IsNullOrEmpty(p_strGrpName))
                        l_SqlCmd.CommandText = m_strBankData;
                    else
                    {
                        // Banks compare T.BIC without the RTRIM used for keys.
                        l_SqlCmd.CommandText = "SELECT * FROM (" + m_strBankData + ") T " +
                                                        "WHERE T.BIC " +
                                                        "NOT IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE GRPNAME = ?)";
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strGrpName));
                    }
                }
                else if (p_iTypeData == 2)
                {
                    if (String.IsNullOrEmpty(p_strGrpName))
                        l_SqlCmd.CommandText = m_strCpteData;
                    else
                    {
                        l_SqlCmd.CommandText = "SELECT * FROM (" + m_strCpteData + ") T " +
                                                        "WHERE RTRIM(T." + m_strSqlFieldBegin + "KEY" + m_strSqlFieldEnd + ") " +
                                                        "NOT IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE GRPNAME = ?)";
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strGrpName));
                    }
                }
                else throw new Exception("DATA TYPE UNKNOWN.");

                l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
                while (!l_SqlRcd.EOF)
                {
                    GrpListTypeData r_GrpListTypeData = new GrpListTypeData();
                    if (p_iTypeData == 0)
                    {
                        // KEY is trimmed, and a blank key drops the row. A NULL NAME becomes an
                        // empty string.
                        r_GrpListTypeData.company_key = l_SqlRcd["KEY"].ToString().Trim();
                        r_GrpListTypeData.company_name = DBNull.Value.Equals(l_SqlRcd["NAME"]) ? "" : ((string)l_SqlRcd["NAME"]).Trim();
                        if (!string.IsNullOrEmpty(r_GrpListTypeData.company_key)) _oRet.Add(r_GrpListTypeData);
                    }
                    else if (p_iTypeData == 1)
                    {
                        // A NULL BIC becomes empty, and the row is then skipped.
                        r_GrpListTypeData.bank_key = DBNull.Value.Equals(l_SqlRcd["BIC"]) ? "" : ((string)l_SqlRcd["BIC"]).Trim();
                        if (!string.IsNullOrEmpty(r_GrpListTypeData.bank_key)) _oRet.Add(r_GrpListTypeData);
                    }
                    else if (p_iTypeData == 2)
                    {
                        // Account rows keep KEY, BIC, COMPANY, BANK and DEVISE, with DEVISE
                        // filling cpte_currency. Each NULL becomes an empty string, and only the
                        // key decides whether the row is kept.
                        r_GrpListTypeData.cpte_key = l_SqlRcd["KEY"].ToString().Trim();
                        r_GrpListTypeData.cpte_bic = DBNull.Value.Equals(l_SqlRcd["BIC"]) ? "" : ((string)l_SqlRcd["BIC"]).Trim();
                        r_GrpListTypeData.cpte_company = DBNull.Value.Equals(l_SqlRcd["COMPANY"]) ? "" : ((string)l_SqlRcd["COMPANY"]).Trim();
                        r_GrpListTypeData.cpte_bank = DBNull.Value.Equals(l_SqlRcd["BANK"]) ? "" : ((string)l_SqlRcd["BANK"]).Trim();
                        r_GrpListTypeData.cpte_currency = DBNull.Value.Equals(l_SqlRcd["DEVISE"]) ? "" : ((string)l_SqlRcd["DEVISE"]).Trim();
                        if (!string.IsNullOrEmpty(r_GrpListTypeData.cpte_key)) _oRet.Add(r_GrpListTypeData);

                    }
                    l_SqlRcd.MoveNext();
                }
                l_SqlRcd.Close();
                l_SqlRcd = null;

                if (p_iTypeData == 2) //BANK ACCOUNT
                {
                    // Runs the company query again, without the member exclusion, to build the
                    // company filter. The "*" entry is added only when filtercompany is null on
                    // entry and a first row arrives, so with no company rows the list stays as it
                    // was passed.
                    l_SqlCmd.CommandText = m_strCompanyData;
                    l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
                    while (!l_SqlRcd.EOF)
                    {
                        if(p_oDataFilter.filtercompany == null)
                        {
                            p_oDataFilter.filtercompany = new List<GrpListTypeDataFilterElmnt>();
                            GrpListTypeDataFilterElmnt joTmp = new GrpListTypeDataFilterElmnt();
                            joTmp.key = "*";
                            joTmp.val = "*";
                            p_oDataFilter.filtercompany.Add(joTmp);
                        }
                        
                        GrpListTypeDataFilterElmnt r_FilterData = new GrpListTypeDataFilterElmnt();
                        r_FilterData.key = l_SqlRcd["KEY"].ToString().Trim();
                        r_FilterData.val = DBNull.Value.Equals(l_SqlRcd["NAME"]) ? "" : ((string)l_SqlRcd["NAME"]).Trim();

                        p_oDataFilter.filtercompany.Add(r_FilterData);
                        l_SqlRcd.MoveNext();
                    }
                    l_SqlRcd.Close();
                    l_SqlRcd = null;

                    // The currency list is always replaced. It starts with "*", followed by one
                    // entry per Ccy with Code as key and Desc as label.
                    p_oDataFilter.filtercurrency = new List<GrpListTypeDataFilterElmnt>();
                    GrpListTypeDataFilterElmnt joTmp1 = new GrpListTypeDataFilterElmnt();
                    joTmp1.key = "*";
                    joTmp1.val = "*";
                    p_oDataFilter.filtercurrency.Add(joTmp1);

                    Currency oCcy = new Currency();
                    List<Ccy> oCcyList = new List<Ccy>();
                    // The language code selects the locale id passed to GetCcyList: "0C" gives
                    // 1036, "0A" gives 1034, and any other code, including null, gives 1033.
                    oCcyList = oCcy.GetCcyList(p_strLang == "0C" ? 1036 : p_strLang == "0A" ? 1034 : 1033);
                    for (int i = 0; i < oCcyList.Count; i++)
                    {
                        GrpListTypeDataFilterElmnt joFilterData = new GrpListTypeDataFilterElmnt();
                        joFilterData.key = oCcyList[i].Code;
                        joFilterData.val = oCcyList[i].Desc;
                        p_oDataFilter.filtercurrency.Add(joFilterData);
                    }

                    // Bank name choices follow the company pattern: KEY and NAME per row, with a
                    // leading "*" only when filterbank starts null and at least one row exists.
                    l_SqlCmd.CommandText = m_strBankNameData;
                    l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
                    while (!l_SqlRcd.EOF)
                    {
                        if (p_oDataFilter.filterbank == null)
                        {
                            p_oDataFilter.filterbank = new List<GrpListTypeDataFilterElmnt>();
                            GrpListTypeDataFilterElmnt joTmp = new GrpListTypeDataFilterElmnt();
                            joTmp.key = "*";
                            joTmp.val = "*";
                            p_oDataFilter.filterbank.Add(joTmp);
                        }

                        GrpListTypeDataFilterElmnt r_FilterData = new GrpListTypeDataFilterElmnt();
                        r_FilterData.key = l_SqlRcd["KEY"].ToString().Trim();
                        r_FilterData.val = DBNull.Value.Equals(l_SqlRcd["NAME"]) ? "" : ((string)l_SqlRcd["NAME"]).Trim();

                        p_oDataFilter.filterbank.Add(r_FilterData);
                        l_SqlRcd.MoveNext();
                    }
                    l_SqlRcd.Close();
                    l_SqlRcd = null;

                }

                l_SqlCmd = null;

                l_SqlConn.Close();
                l_SqlConn = null;
            }
            catch (Exception Ex)
            {
                if (Debug) Console.WriteLine("GroupList error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlRcd != null) { if (l_SqlRcd.State == (int)ADODB.ObjectStateEnum.adStateOpen) { l_SqlRcd.Close(); l_SqlRcd = null; } }
                if (l_SqlConn != null) { if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) l_SqlConn.Close(); }
                throw new Exception(Ex.Message);
            }

            return _oRet;
        }

        /// <summary>
        /// Group header plus members, as passed to GroupCreate and GroupUpdate and as filled by
        /// GroupGetData. grptype and grpsubtype are written only on create; an update changes only
        /// grpdesc, grppublic and the members.
        /// </summary>
        public class Group
        {
            public String grpname;
            public int grptype;
            public int grpsubtype;
            public String grpdesc;
            public int grppublic;
            public List<GroupData> listgroupdata;
        }

        /// <summary>
        /// One member. When writing, typedata must be "VARCHAR" and valdata is stored in TVARCHAR.
        /// descdata is filled only on read, from NAME for subtype-0 groups and from BIC for
        /// subtype-2 groups.
        /// </summary>
        public class GroupData
        {
            public String typedata;
            public String valdata;
            public String descdata;
        }

        /// <summary>
        /// Inserts the group header owned by p_strUserCode, then one DTSGROUP_ELEMT row per member,
        /// all in one transaction. A member whose typedata is not exactly "VARCHAR" throws in the
        /// middle of the loop, which rolls back the header and every member inserted before it.
        /// </summary>
        public void GroupCreate(Group p_oGroup, String p_strUserCode)
        {
            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            int i;
            object l_objRetCount;
            int ilTransactionLevel = 0;

            try
            {
                // Checked before the connection opens, so an empty list does no database work. A
                // null list throws NullReferenceException, which is rethrown as its message.
                if (p_oGroup.listgroupdata.Count == 0) throw new Exception("NO DATA FOUND.");

                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                // BeginTrans returns the nesting level, which is non-zero once a transaction is
                // open. The catch rolls back only when it sees a non-zero value, and the value is
                // reset to 0 right after the commit so that a later failure does not try to roll
                // back committed work.
                ilTransactionLevel = l_SqlConn.BeginTrans();

                l_SqlCmd.CommandText = "INSERT INTO DTSGROUP(GRPNAME, GRPTYPE, GRPSUBTYPE, GRPDESC, GRPPUBLIC, GRPOWNER) VALUES(?,?,?,?,?,?)";
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                // Numeric parameters get scale 0 and precision 5, or precision 1 for GRPPUBLIC.
                // They are adjusted by index, so the order of the Append calls must match both
                // these indexes and the ? order in the INSERT.
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, p_oGroup.grptype));
                l_SqlCmd.Parameters[1].NumericScale = 0;
                l_SqlCmd.Parameters[1].Precision = 5;
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPSUBTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, p_oGroup.grpsubtype));
                l_SqlCmd.Parameters[2].NumericScale = 0;
                l_SqlCmd.Parameters[2].Precision = 5;
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPDESC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpdesc));
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPPUBLIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, p_oGroup.grppublic));
                l_SqlCmd.Parameters[4].NumericScale = 0;
                l_SqlCmd.Parameters[4].Precision = 1;
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strUserCode));
                l_SqlCmd.Execute(out l_objRetCount, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                
                // Parameters are positional and the command is reused, so the collection is
                // emptied before the next statement. Deleting from the last index down keeps the
                // lower indexes valid during the loop.
                for (i = l_SqlCmd.Parameters.Count - 1; i >= 0; i--) l_SqlCmd.Parameters.Delete(i);

                for (i = 0; i < p_oGroup.listgroupdata.Count; i++)
                {
                    // String.Compare is case-sensitive here, so "varchar" is refused.
                    if (String.Compare(p_oGroup.listgroupdata[i].typedata, "VARCHAR") == 0)
                    {
                        l_SqlCmd.CommandText = "INSERT INTO DTSGROUP_ELEMT(GRPNAME, TVARCHAR) VALUES(?,?)";
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("TVARCHAR", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.listgroupdata[i].valdata));
                        l_SqlCmd.Execute(out l_objRetCount, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                        for (int j = l_SqlCmd.Parameters.Count - 1; j >= 0; j--) l_SqlCmd.Parameters.Delete(j);
                    }
                    else
                    {
                        throw new Exception("ONLY DATA TYPE VARCHAR WAS IMPLEMENTED.");
                    }
                }

                l_SqlConn.CommitTrans();
                ilTransactionLevel = 0;

                l_SqlCmd = null;

                l_SqlConn.Close();
                l_SqlConn = null;
            }
            catch (Exception Ex)
            {
                // The transaction is rolled back only if the connection opened and a transaction
                // is still marked open.
                if (Debug) Console.WriteLine("GroupCreate error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlConn != null){
                    if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen){
                        if(ilTransactionLevel != 0) l_SqlConn.RollbackTrans();
                        l_SqlConn.Close();
                    }
                }
                throw new Exception(Ex.Message);
            }
        }

        /// <summary>
        /// Replaces a group's description, public flag and full member list, but only for its
        /// owner. The header UPDATE must touch exactly one row; otherwise the permission message is
        /// thrown and the transaction rolls back. The members are then deleted and reinserted from
        /// p_oGroup, so the stored list ends up equal to the passed list.
        /// </summary>
        public void GroupUpdate(Group p_oGroup, String p_strUserCode)
        {
            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            int i;
            object l_objRetCount;
            object Records;
            int ilTransactionLevel = 0;

            try
            {
                if (p_oGroup.listgroupdata.Count == 0) throw new Exception("NO DATA FOUND.");

                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                ilTransactionLevel = l_SqlConn.BeginTrans();

                l_SqlCmd.CommandText = "UPDATE DTSGROUP SET GRPDESC = ? ,GRPPUBLIC = ? WHERE GRPNAME = ? AND GRPOWNER = ?";
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPDESC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpdesc));
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPPUBLIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, p_oGroup.grppublic));
                l_SqlCmd.Parameters[1].NumericScale = 0;
                l_SqlCmd.Parameters[1].Precision = 1;
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strUserCode));
                l_SqlCmd.Execute(out l_objRetCount, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                
                for (i = l_SqlCmd.Parameters.Count - 1; i >= 0; i--) l_SqlCmd.Parameters.Delete(i);

                // l_objRetCount holds the number of rows the UPDATE touched. It is 0 when the name
                // does not exist or belongs to another owner.
                if ((int)l_objRetCount != 1)
                    throw new Exception("YOU DO NOT HAVE PERMISSION TO UPDATE THIS GROUP [" + p_oGroup.grpname + "].");

                // The subquery repeats the owner check, so only the members of a group owned by
                // p_strUserCode are removed.
                l_SqlCmd.CommandText = "DELETE FROM DTSGROUP_ELEMT WHERE GRPNAME = (SELECT GRPNAME FROM DTSGROUP WHERE GRPNAME = ? AND GRPOWNER = ?)";
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strUserCode));
                l_SqlCmd.Execute(out Records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                for (i = l_SqlCmd.Parameters.Count - 1; i >= 0; i--) l_SqlCmd.Parameters.Delete(i);

                for (i = 0; i < p_oGroup.listgroupdata.Count; i++)
                {
                    if (String.Compare(p_oGroup.listgroupdata[i].typedata, "VARCHAR") == 0)
                    {
                        l_SqlCmd.CommandText = "INSERT INTO DTSGROUP_ELEMT(GRPNAME, TVARCHAR) VALUES(?,?)";
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("TVARCHAR", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.listgroupdata[i].valdata));
                        l_SqlCmd.Execute(out Records, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                        for (int j = l_SqlCmd.Parameters.Count - 1; j >= 0; j--) l_SqlCmd.Parameters.Delete(j);
                    }
                    else
                    {
                        throw new Exception("ONLY DATA TYPE VARCHAR WAS IMPLEMENTED.");
                    }
                }

                l_SqlConn.CommitTrans();
                ilTransactionLevel = 0;

                l_SqlCmd = null;

                l_SqlConn.Close();
                l_SqlConn = null;
            }
            catch (Exception Ex)
            {
                if (Debug) Console.WriteLine("GroupUpdate error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlConn != null) {
                    if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen){
                        if (ilTransactionLevel != 0) l_SqlConn.RollbackTrans();
                        l_SqlConn.Close();
                    }
                }
                throw new Exception(Ex.Message);
            }
        }
        /// <summary>
        /// Fills the group named in p_oGroup.grpname with its subtype, description, public flag and
        /// members, provided the user owns it or it is public; otherwise it throws. Members are
        /// resolved through the company or account query for subtypes 0 and 2 when that query text
        /// is not blank, which also supplies a description. All other cases read the raw TVARCHAR
        /// values.
        /// </summary>
        public void GroupGetData(ref Group p_oGroup, String p_strUserCode)
        {
            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            ADODB.Recordset l_SqlRcd = new ADODB.Recordset();
            object l_objRetCount;

            try
            {
                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                l_SqlCmd.CommandText = "SELECT GRPDESC,GRPSUBTYPE,GRPPUBLIC FROM DTSGROUP WHERE GRPNAME = ? AND (GRPOWNER = ? OR GRPPUBLIC = 1)";
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strUserCode));        
                l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
                
                // The two parameters are removed now, so the member query below binds its single ?
                // to the group name.
                for (int j = l_SqlCmd.Parameters.Count - 1; j >= 0; j--) l_SqlCmd.Parameters.Delete(j);

                // No row means the group does not exist or is private to another user, and both
                // cases give the same error.
                if (!l_SqlRcd.EOF)
                {
                    // GRPSUBTYPE and GRPPUBLIC are unboxed straight to int, so the provider must
                    // return them as 32-bit integers.
                    p_oGroup.grpsubtype = (int)l_SqlRcd["GRPSUBTYPE"];
                    p_oGroup.grpdesc = DBNull.Value.Equals(l_SqlRcd["GRPDESC"]) ? "" : ((string)l_SqlRcd["GRPDESC"]).Trim();
                    p_oGroup.grppublic = (int)l_SqlRcd["GRPPUBLIC"];
                }
                else
                    throw new Exception("UNKKNOW GROUP [" + p_oGroup.grpname + "].");
                
                l_SqlRcd.Close();
                l_SqlRcd = null;

                // Subtype 0 joins the company query and subtype 2 the account query, keeping only
                // rows whose trimmed KEY is a stored member. A stored member with no matching row
                // in that query is not returned. Subtype 1, or blank query text, falls back to the
                // plain member list.
                if (p_oGroup.grpsubtype == 0 && !string.IsNullOrWhiteSpace(m_strCompanyData))
                {
                    l_SqlCmd.CommandText = "SELECT * FROM (" + m_strCompanyData + ") T " +
                                            "WHERE RTRIM(T." + m_strSqlFieldBegin + "KEY" + m_strSqlFieldEnd + ") " +
                                            "IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE GRPNAME = ?)";
                }
                else if (p_oGroup.grpsubtype == 2 && !string.IsNullOrWhiteSpace(m_strCpteData))
                {
                    l_SqlCmd.CommandText = "SELECT * FROM (" + m_strCpteData + ") T " +
                                           "WHERE RTRIM(T." + m_strSqlFieldBegin + "KEY" + m_strSqlFieldEnd + ") " +
                                           "IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE GRPNAME = ?)";
                }
                else
                    l_SqlCmd.CommandText = "SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE GRPNAME = ?";
                
                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oGroup.grpname));
                l_SqlRcd = l_SqlCmd.Execute(out l_objRetCount);
     
                while (!l_SqlRcd.EOF)
                {
                    // The list is created on the first member, so a group with no members leaves
                    // listgroupdata as it was passed, possibly null. Members are appended to any
                    // list already present.
                    if (p_oGroup.listgroupdata == null) p_oGroup.listgroupdata = new List<GroupData>();
                    GroupData ooGroupData = new GroupData();

                    if (p_oGroup.grpsubtype == 0 && !string.IsNullOrWhiteSpace(m_strCompanyData))
                    {
                        ooGroupData.valdata = DBNull.Value.Equals(l_SqlRcd["KEY"]) ? "" : ((string)l_SqlRcd["KEY"]).Trim();
                        ooGroupData.descdata = DBNull.Value.Equals(l_SqlRcd["NAME"]) ? "" : ((string)l_SqlRcd["NAME"]).Trim();
                    }
                    else if (p_oGroup.grpsubtype == 2 && !string.IsNullOrWhiteSpace(m_strCpteData))
                    {
                        ooGroupData.valdata = DBNull.Value.Equals(l_SqlRcd["KEY"]) ? "" : ((string)l_SqlRcd["KEY"]).Trim();
                        // For subtype 2, the account's BIC becomes the description.
                        ooGroupData.descdata = DBNull.Value.Equals(l_SqlRcd["BIC"]) ? "" : ((string)l_SqlRcd["BIC"]).Trim();
                    }
                    else
                    {
                        // Only valdata is set here, so descdata stays null.
                        ooGroupData.valdata = DBNull.Value.Equals(l_SqlRcd["TVARCHAR"]) ? "" : ((string)l_SqlRcd["TVARCHAR"]).Trim();
                    }
                    
                    p_oGroup.listgroupdata.Add(ooGroupData);
                    l_SqlRcd.MoveNext();
                }
                l_SqlRcd.Close();
                l_SqlRcd = null;

                l_SqlCmd = null;
                l_SqlConn.Close();
                l_SqlConn = null;
            }
            catch (Exception Ex)
            {
                if (Debug) Console.WriteLine("GroupGetData error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlConn != null) { if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) l_SqlConn.Close(); }
                throw new Exception(Ex.Message);
            }
        }

        /// <summary>
        /// Deletes, in one transaction, each listed group whose name and owner match p_strUserCode.
        /// A group owned by someone else matches no row and is passed over without error. Only
        /// grpname is read from each Group, and an empty list commits an empty transaction.
        /// </summary>
        public void GroupDelete(List<Group> p_listGroup, String p_strUserCode)
        {
            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            object l_objRetCount;
            int i;
            int ilTransactionLevel = 0;

            try
            {
                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                ilTransactionLevel = l_SqlConn.BeginTrans();

                for (int k = 0; k < p_listGroup.Count; k++)
                {
                    l_SqlCmd.CommandText = "DELETE FROM DTSGROUP WHERE GRPNAME = ? AND  GRPOWNER = ? ";
                    l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_listGroup[k].grpname));
                    l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strUserCode));
                    l_SqlCmd.Execute(out l_objRetCount, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                    // Cleared on each pass, because the next iteration appends its two parameters
                    // again on the same command.
                    for (i = l_SqlCmd.Parameters.Count - 1; i >= 0; i--) l_SqlCmd.Parameters.Delete(i);
                }

                l_SqlConn.CommitTrans();
                ilTransactionLevel = 0;

                l_SqlCmd = null;
                l_SqlConn.Close();
                l_SqlConn = null;
            }
            catch (Exception Ex)
            {
                if (Debug) Console.WriteLine("GroupList error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlConn != null){
                    if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen){
                        if (ilTransactionLevel != 0) l_SqlConn.RollbackTrans();
                        l_SqlConn.Close();
                    }
                }
                throw new Exception(Ex.Message);
            }
        }

        /// <summary>
        /// Reads groups from the JSON file p_strImpFile and writes one report object per group to
        /// p_strReportFile. Each group is checked and inserted in its own transaction, so a
        /// rejected group does not undo those already committed. The report has the form
        /// {"grp_list": [...],"nbrstmtcreated": "n", "nbrstmtrejected": "m"}.
        /// </summary>
        public void GroupImportBatch(string p_strImpFile, string p_strReportFile)
        {
            ADODB.Connection l_SqlConn = new ADODB.Connection();
            ADODB.Command l_SqlCmd = new ADODB.Command();
            StreamWriter p_streamReport = null;
            GrpImpBatch oGroup = new GrpImpBatch();
            Root root = new Root();
            int i;
            object l_objRetCount;
            int ilTransactionLevel = 0;
            int iTotalcreated = 0;
            int iTotalrejected = 0;
            int iIdxProperties = 0;
            bool blSaveObject = false;
            try
            {
                // The report file is created or overwritten before anything is read. On an early
                // failure, the finally block still closes it, leaving a partial report.
                p_streamReport = new StreamWriter(p_strReportFile);
                l_SqlConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
                l_SqlConn.Open(DsnFi, "", "", -1);
                l_SqlCmd.ActiveConnection = l_SqlConn;

                p_streamReport.Write("{\"grp_list\": [");

                // iIdxProperties is the index of the next group object expected. Groups are
                // recognized by their reader path, group[0], group[1] and so on, so only an array
                // under a top-level group property is processed.
                iIdxProperties = 0;
                using (FileStream s = File.Open(p_strImpFile, FileMode.Open))
                using (StreamReader sr = new StreamReader(s))
                using (JsonTextReader reader = new JsonTextReader(sr))
                {
                    // The outer loop only finds a group start. From there, the inner loop reads
                    // every following group itself and comes back here only after a failure or
                    // when the group array ends.
                    while (reader.Read())
                    {
                        // TokenType is compared through its name text; a StartObject at path
                        // group[n] marks the start of group n.
                        if (String.Compare(reader.Path, "group[" + iIdxProperties.ToString() + "]") == 0
                            && reader.TokenType.ToString() == "StartObject")
                        {
                            try
                            {
                                // The index moves to the next group as soon as a group starts,
                                // both here and in the inner loop. After a failure, the outer loop
                                // can then spot the next group by its path.
                                iIdxProperties++;
                                blSaveObject = false;
                                String strPropertyName = "";
                                // A property name is kept in strPropertyName and applied on the
                                // following token, which is its value; that is why the assignment
                                // check comes before the PropertyName check. For {"name":"G1"},
                                // the PropertyName token stores "name", and the next String token
                                // sets oGroup.name to "G1" and clears the stored name.
                                while (reader.Read())
                                {
                                    if (String.Compare(reader.Path, "group[" + iIdxProperties.ToString() + "]") == 0
                                        && reader.TokenType.ToString() == "StartObject") iIdxProperties++;

                                    if (String.Compare(reader.Path, "group") == 0 && reader.TokenType.ToString() == "EndArray")
                                    {
                                        //EndGroupList received
                                        break;
                                    }
                                    // element is handled separately below, so it is excluded from
                                    // reflection. A key with no matching property stays in
                                    // strPropertyName until the next PropertyName replaces it, and
                                    // its value is ignored.
                                    if (!string.IsNullOrEmpty(strPropertyName) && strPropertyName != "element")
                                    {
                                        var propertyInfo = oGroup.GetType().GetProperty(strPropertyName);
                                        if (propertyInfo != null)
                                        {
                                            if (Debug) Console.WriteLine("\t\tgroup -> PropertyName :[" + strPropertyName + "] Value :[" + reader.Value + "]");
                                            // Convert.ChangeType uses the invariant culture. A
                                            // JSON integer, read as Int64, becomes an int for
                                            // type, and a string such as "1" also converts, while
                                            // a value like "x" throws and rejects the group.
                                            propertyInfo.SetValue(oGroup, Convert.ChangeType(reader.Value, propertyInfo.PropertyType, CultureInfo.InvariantCulture), null);
                                            strPropertyName = "";
                                        }
                                        else {
                                            if (Debug)
                                                Console.WriteLine("\t\t" + strPropertyName + " does not exist for group level.");
                                        }
                                    }
                                    if (reader.TokenType.ToString() == "PropertyName")
                                        strPropertyName = reader.Value.ToString();
                                    // The element array is read here up to its EndArray. The list
                                    // is created on StartArray and each String token is added;
                                    // numbers or other tokens in the array are ignored.
                                    if (reader.TokenType.ToString() == "PropertyName" && reader.Value.ToString() == "element")
                                    {
                                        while (reader.Read())
                                        {
                                            if (reader.TokenType.ToString() == "StartArray")
                                            {
                                                if (oGroup.element == null) oGroup.element = new List<string>();
                                            }
                                            if (reader.TokenType.ToString() == "String")
                                            {
                                                oGroup.element.Add(reader.Value.ToString());
                                            }
                                            if (reader.TokenType.ToString() == "EndArray")
                                            {
                                                break;
                                            }
                                        }
                                    }
                                    // The end of a group object triggers the checks and the
                                    // inserts. m_CtrlGroup runs inside the transaction begun here,
                                    // on the same command and connection as the inserts.
                                    if (reader.TokenType.ToString() == "EndObject")
                                    {
                                        blSaveObject = true;
                                        if (Debug) Console.WriteLine("EndObject group");
                                        ilTransactionLevel = l_SqlConn.BeginTrans();

                                        //==== BATCH RULE HERE
                                        m_CtrlGroup(ref l_SqlCmd, oGroup);

                                        // Same header insert as GroupCreate, but the owner comes
                                        // from the file instead of the caller.
                                        l_SqlCmd.CommandText = "INSERT INTO DTSGROUP(GRPNAME, GRPTYPE, GRPSUBTYPE, GRPDESC, GRPPUBLIC, GRPOWNER) VALUES(?,?,?,?,?,?)";
                                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, oGroup.name));
                                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oGroup.type));
                                        l_SqlCmd.Parameters[1].NumericScale = 0;
                                        l_SqlCmd.Parameters[1].Precision = 5;
                                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPSUBTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oGroup.subtype));
                                        l_SqlCmd.Parameters[2].NumericScale = 0;
                                        l_SqlCmd.Parameters[2].Precision = 5;
                                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPDESC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, oGroup.description));
                                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPPUBLIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, oGroup.@public));
                                        l_SqlCmd.Parameters[4].NumericScale = 0;
                                        l_SqlCmd.Parameters[4].Precision = 1;
                                        l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPOWNER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, oGroup.owner));
                                        l_SqlCmd.Execute(out l_objRetCount, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                                        for (i = l_SqlCmd.Parameters.Count - 1; i >= 0; i--) l_SqlCmd.Parameters.Delete(i);

                                        // Blank or whitespace members are skipped; m_CtrlGroup has
                                        // already required at least one non-blank member.
                                        for (int j = 0; j < oGroup.element.Count; j++)
                                        {
                                            if (!string.IsNullOrWhiteSpace(oGroup.element[j]))
                                            {
                                                l_SqlCmd.CommandText = "INSERT INTO DTSGROUP_ELEMT(GRPNAME, TVARCHAR) VALUES(?,?)";
                                                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, oGroup.name));
                                                l_SqlCmd.Parameters.Append(l_SqlCmd.CreateParameter("TVARCHAR", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, oGroup.element[j]));
                                                l_SqlCmd.Execute(out l_objRetCount, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                                                for (int k = l_SqlCmd.Parameters.Count - 1; k >= 0; k--) l_SqlCmd.Parameters.Delete(k);
                                            }
                                        }
                                        l_SqlConn.CommitTrans();
                                        ilTransactionLevel = 0;

                                        // A comma goes before every report entry except the first,
                                        // which keeps the grp_list array valid. Both counters are
                                        // tested because created and rejected entries share the
                                        // same array.
                                        if (iTotalcreated > 0 || iTotalrejected > 0) p_streamReport.Write(",");
                                        iTotalcreated++;
                                        m_GenRpt(p_streamReport, oGroup);
                                        // A fresh object is used for the next group, so no
                                        // property of this one carries over.
                                        oGroup = null;
                                        oGroup = new GrpImpBatch();
                                    }
                                }
                            }
                            catch (Exception Ex)
                            {
                                // The path is taken at the failing token, before any skipping
                                // moves the reader, and goes into the error text, for example
                                // [group[2].type] [message].
                                string currentpath = (reader.Path != null) ? reader.Path : "";

                                // Tokens deeper than depth 3 are skipped, so the reader leaves a
                                // nested value such as the element array before the group's
                                // remaining properties are read.
                                while (reader.Depth > 3)
                                {
                                    reader.Skip();
                                    reader.Read();
                                }

                                // When the failure came before the group's end, the rest of its
                                // properties are still read, so the rejected report can show the
                                // name and owner. The reader is then left on the group's end.
                                if (!blSaveObject)
                                {    
                                    String strPropertyName = "";
                                    while (reader.Read())
                                    {
                                        if (!string.IsNullOrEmpty(strPropertyName))
                                        {
                                            var propertyInfo = oGroup.GetType().GetProperty(strPropertyName);
                                            if (propertyInfo != null)
                                            {
                                                if (Debug) Console.WriteLine("\t\tgroup -> PropertyName :[" + strPropertyName + "] Value :[" + reader.Value + "]");
                                                propertyInfo.SetValue(oGroup, Convert.ChangeType(reader.Value, propertyInfo.PropertyType, CultureInfo.InvariantCulture), null);
                                                strPropertyName = "";
                                            }
                                            else
                                            {
                                                if (Debug)
                                                    Console.WriteLine("\t\t" + strPropertyName + " does not exist for group level.");
                                            }
                                        }
                                        if (reader.TokenType.ToString() == "PropertyName")
                                            strPropertyName = reader.Value.ToString();
                                        if (reader.TokenType.ToString() == "EndObject")
                                        {
                                            break;
                                        }
                                    }
                                }

                                // Rejected entries carry the rejected status and the error. Name
                                // and owner are whatever was read for the group, possibly null.
                                if (iTotalcreated > 0 || iTotalrejected > 0) p_streamReport.Write(",");
                                iTotalrejected++;
                                m_GenRpt(p_streamReport, oGroup, "[" + currentpath + "] [" + Ex.Message + "]");
                                oGroup = null;
                                oGroup = new GrpImpBatch();

                                // A transaction is open only if the failure came after the group's
                                // end. Parameters are cleared as well, because the failure can
                                // occur between an Append and the matching Delete.
                                if (ilTransactionLevel != 0){
                                    l_SqlConn.RollbackTrans();
                                    ilTransactionLevel = 0;
                                }
                                for (i = l_SqlCmd.Parameters.Count - 1; i >= 0; i--) l_SqlCmd.Parameters.Delete(i);

                            }
                        }
                    }
                    
                }
                // Closes the grp_list array whether or not any group was read.
                p_streamReport.Write("]");
                // When no group was created or rejected, a non-blank ErrorCode on root turns the
                // run into an exception built from root's message and string.
                if (iTotalcreated == 0 && iTotalrejected == 0)
                {
                    if (!string.IsNullOrWhiteSpace(root.ErrorCode))
                    {
                        throw new Exception("ErrorMessage [" + 
                                           (string.IsNullOrWhiteSpace(root.ErrorMessage) ? "" : root.ErrorMessage) + "] ErrorString [" + 
                                           (string.IsNullOrWhiteSpace(root.ErrorString) ? "" : root.ErrorString) + "]");
                    }
                }
                // StreamWriter.Write formats {0} and {1}, so 3 created and 1 rejected give
                // ,"nbrstmtcreated": "3", "nbrstmtrejected": "1" before the closing brace. The
                // counts are written as JSON strings.
                p_streamReport.Write(",\"nbrstmtcreated\": \"{0}\", \"nbrstmtrejected\": \"{1}\"", iTotalcreated, iTotalrejected);
                p_streamReport.Write("}");
            }
            catch (Exception Ex)
            {
                // Reached by failures outside the per-group handler, such as opening the report
                // file, the connection or the input file. Any open transaction is rolled back and
                // only the message is rethrown.
                if (Debug) Console.WriteLine("RecordJob error : HResult = [" + Ex.HResult.ToString() + "] ,Message = [" + Ex.Message + "], StackTrace = [" + Ex.StackTrace + "]");
                if (l_SqlConn != null){
                    if (l_SqlConn.State == (int)ADODB.ObjectStateEnum.adStateOpen){
                        if (ilTransactionLevel != 0) l_SqlConn.RollbackTrans();
                        l_SqlConn.Close();
                    }
                }
                throw new Exception(Ex.Message);
            }
            finally
            {
                if (p_streamReport != null)
                {
                    p_streamReport.Close();
                    p_streamReport.Dispose();
                }
            }
        }

        /// <summary>
        /// Checks one imported group and throws at the first rule it breaks, and that message
        /// becomes the report's error text. The rules run in a fixed order: name, uniqueness, type,
        /// subtype, description, owner, public flag, members. Two lookups run on p_oCmd, and its
        /// parameters are cleared after each so that the caller's next INSERT starts with an empty
        /// collection.
        /// </summary>
        private void m_CtrlGroup(ref ADODB.Command p_oCmd, GrpImpBatch l_oGrpImpBatch)
        {
            if (string.IsNullOrWhiteSpace(l_oGrpImpBatch.name))
            {
                throw new Exception("group name required");
            }
            // The 128-character limit matches the size given to the GRPNAME parameter in the
            // inserts.
            if (l_oGrpImpBatch.name.Length > 128)
            {
                throw new Exception("group name too long");
            }

            object l_objRetCount;
            Recordset objRs = null;
            int iCount = 0;
            // The count includes groups committed earlier in the same import, since each group
            // commits before the next one is checked. A name repeated in the file is therefore
            // rejected the second time.
            p_oCmd.CommandText = "SELECT COUNT(*) AS GRPCOUNT FROM DTSGROUP WHERE GRPNAME = ?";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, l_oGrpImpBatch.name));
            objRs = p_oCmd.Execute(out l_objRetCount);
            iCount = (int)objRs["GRPCOUNT"];
            objRs.Close();
            objRs = null;
            for (int k = p_oCmd.Parameters.Count - 1; k >= 0; k--) p_oCmd.Parameters.Delete(k);

            if (iCount > 0)
            {
                throw new Exception("group name already exists");
            }

            // -1 is the property default, so it means the type was absent. Only type 0 is
            // accepted, the same type GroupList shows.
            if (l_oGrpImpBatch.type == -1)
            {
                throw new Exception("group type required");
            }
            if (l_oGrpImpBatch.type != 0)
            {
                throw new Exception("wrong group type");
            }
            if (l_oGrpImpBatch.subtype == -1)
            {
                throw new Exception("group subtype required");
            }
            // Subtypes 0, 1 and 2 are the codes that GroupListTypeData and GroupGetData use.
            if (l_oGrpImpBatch.subtype != 0 && l_oGrpImpBatch.subtype != 1 && l_oGrpImpBatch.subtype != 2)
            {
                throw new Exception("wrong group subtype");
            }

            // A missing description is allowed and is inserted as null.
            if (l_oGrpImpBatch.description != null && l_oGrpImpBatch.description.Length > 128)
            {
                throw new Exception("group description too long");
            }

            if (string.IsNullOrWhiteSpace(l_oGrpImpBatch.owner))
            {
                throw new Exception("group owner required");
            }

            Recordset objRsUser = null;
            int iUserCount = 0;
            // The owner must exist as a USER_CODE in UM_USERS.
            p_oCmd.CommandText = "SELECT COUNT(*) AS USRCOUNT FROM UM_USERS WHERE USER_CODE = ?";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GRPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, l_oGrpImpBatch.owner));
            objRsUser = p_oCmd.Execute(out l_objRetCount);
            iUserCount = (int)objRsUser["USRCOUNT"];
            objRsUser.Close();
            objRsUser = null;
            for (int k = p_oCmd.Parameters.Count - 1; k >= 0; k--) p_oCmd.Parameters.Delete(k);

            if (iUserCount == 0)
            {
                throw new Exception("Unknown group owner");
            }

            if (l_oGrpImpBatch.@public == -1)
            {
                throw new Exception("public/private group indication required");
            }
            if (l_oGrpImpBatch.@public != 0 && l_oGrpImpBatch.@public != 1)
            {
                throw new Exception("incorrect public/private group indication");
            }

            // A member list must exist and hold at least one non-blank entry. ["", " ", "A1"]
            // passes, while ["", " "] fails with the same message as a missing list.
            if (l_oGrpImpBatch.element == null)
            {
                throw new Exception("the group must contain at least one element");
            }
            bool blOkMin = false;
            for (int j = 0; j < l_oGrpImpBatch.element.Count; j++)
            {
                if (!string.IsNullOrWhiteSpace(l_oGrpImpBatch.element[j])){
                    blOkMin = true;
                    break;
                }
            }
            if(!blOkMin)
                throw new Exception("the group must contain at least one element");
        }

        /// <summary>
        /// Writes one report object for an imported group: name, type and owner, then status
        /// "created" when p_strErrMess is null, or "rejected" with the error. The error goes
        /// through JavaScriptStringEncode, so quotes and line breaks in an exception message stay
        /// inside the JSON string. Example: {"name":"G1",
        /// "type":"0","owner":"U1","status":"created"}.
        /// </summary>
        private void m_GenRpt(StreamWriter p_streamReport, GrpImpBatch p_oGrpImpBatch, String p_strErrMess = null)
        {
            StringBuilder j = new StringBuilder(256);
            
                j.Append("{");
                j.Append("\"name\":\"" + p_oGrpImpBatch.name + "\", ");
                // type is written as text, so a group without a type shows "-1".
                j.Append("\"type\":\"" + p_oGrpImpBatch.type + "\",");
                j.Append("\"owner\":\"" + p_oGrpImpBatch.owner + "\",");
            
            if (p_strErrMess == null)
            {
                j.Append("\"status\":\"" + "created" + "\"");
            }
            else
            {
                // The line break and spaces between status and error are whitespace inside the
                // object and do not change the JSON value.
                j.AppendFormat("\"status\":\"rejected\",\r\n                                      \"error\":\"{0}\"", HttpUtility.JavaScriptStringEncode(p_strErrMess));
            }
            j.Append("}");
            p_streamReport.Write(j.ToString());
        }
    }
}

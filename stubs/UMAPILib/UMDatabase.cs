// Internal plumbing of the user-management library stand-in: the workgroup a UMAPILib object works on (its
// connection string, read from the data-link file named by the XDLO_DATALINKS environment variable) and the ODBC
// access to the UM_* tables of that workgroup's database.
//   <datalinks>
//     <workgroup name="WG1">
//       <product name="CS" dba="ODBC string" dbo="ODBC string" users="ODBC string"/>
//     </workgroup>
//   </datalinks>
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;
using static UMAPILib.UmapiEnums;

namespace UMAPILib
{
    #region Workgroup
    /// <summary>
    /// A workgroup and its database (the "users" connection string of product CS). This object is what the public
    /// classes hand out as their Database and copy with CopyWorkgroupInfos.
    /// </summary>
    internal class WorkgroupInfos
    {
        private const string _DATALINKS_ENV_ = "XDLO_DATALINKS";
        private const string _PRODUCT_ = "CS";
        private const string _CONNSTR_ = "users";

        private string m_strConnectionString = null;

        internal WorkgroupInfos(string p_strWorkgroup)
        {
            Workgroup = p_strWorkgroup;
        }

        internal string Workgroup { get; private set; }

        /// <summary>
        /// ODBC connection string of the workgroup, read from the data-link file on first use.
        /// </summary>
        internal string ConnectionString
        {
            get
            {
                if (m_strConnectionString == null)
                {
                    m_strConnectionString = m_ReadConnectionString(Workgroup);
                }
                return m_strConnectionString;
            }
        }

        /// <summary>
        /// Value of one keyword of the connection string (Database, Driver...), "" when absent.
        /// </summary>
        internal string ConnectionStringValue(string p_strKey)
        {
            Match l_oMatch = Regex.Match(";" + ConnectionString, ";\\s*" + Regex.Escape(p_strKey) + "\\s*=\\s*(\\{[^}]*\\}|[^;]*)", RegexOptions.IgnoreCase);
            return l_oMatch.Success ? l_oMatch.Groups[1].Value.Trim().Trim('{', '}') : "";
        }

        private static string m_ReadConnectionString(string p_strWorkgroup)
        {
            if (String.IsNullOrEmpty(p_strWorkgroup))
            {
                throw new UMAPIException(ExceptionMessagesEnum.UnknownWorkgroupUMAPIException, CultureInfo.CurrentUICulture);
            }
            string l_strFile = Environment.GetEnvironmentVariable(_DATALINKS_ENV_);
            if (String.IsNullOrWhiteSpace(l_strFile))
            {
                throw new InvalidOperationException("The data links cannot be read: environment variable " + _DATALINKS_ENV_ + " is not set.");
            }
            if (!File.Exists(l_strFile))
            {
                throw new FileNotFoundException("The data-link file does not exist.", l_strFile);
            }

            XmlDocument l_oDoc = new XmlDocument();
            l_oDoc.Load(l_strFile);
            foreach (XmlElement l_oWkGrp in l_oDoc.SelectNodes("/datalinks/workgroup"))
            {
                if (String.Compare(l_oWkGrp.GetAttribute("name"), p_strWorkgroup, true, CultureInfo.InvariantCulture) != 0)
                {
                    continue;
                }
                foreach (XmlElement l_oProduct in l_oWkGrp.SelectNodes("product"))
                {
                    if (String.Compare(l_oProduct.GetAttribute("name"), _PRODUCT_, true, CultureInfo.InvariantCulture) == 0
                        && !String.IsNullOrEmpty(l_oProduct.GetAttribute(_CONNSTR_)))
                    {
                        return l_oProduct.GetAttribute(_CONNSTR_);
                    }
                }
            }
            throw new UMAPIException(ExceptionMessagesEnum.UnknownWorkgroupUMAPIException, CultureInfo.CurrentUICulture);
        }
    }

    /// <summary>
    /// Implemented by every object that works on a workgroup, so that CopyWorkgroupInfos takes any of them.
    /// </summary>
    internal interface IWorkgroupInfos
    {
        WorkgroupInfos WorkgroupInfos { get; }
    }
    #endregion

    #region Database access
    /// <summary>
    /// Plain ODBC access to the UM_* tables: one connection per statement, values as '?' parameters.
    /// </summary>
    internal static class UMDatabase
    {
        internal static WorkgroupInfos InfosOf(object p_oSource)
        {
            IWorkgroupInfos l_oSource = p_oSource as IWorkgroupInfos;
            if (l_oSource != null)
            {
                return l_oSource.WorkgroupInfos;
            }
            WorkgroupInfos l_oInfos = p_oSource as WorkgroupInfos;
            if (l_oInfos != null)
            {
                return l_oInfos;
            }
            throw new ArgumentException("The object holds no workgroup.", "p_oSource");
        }

        internal static DataTable Query(WorkgroupInfos p_oWkg, string p_strSql, params object[] p_aValues)
        {
            using (OdbcConnection l_oConn = new OdbcConnection(p_oWkg.ConnectionString))
            using (OdbcCommand l_oCmd = m_Command(l_oConn, p_strSql, p_aValues))
            using (OdbcDataAdapter l_oAdapter = new OdbcDataAdapter(l_oCmd))
            {
                DataTable l_oTable = new DataTable();
                l_oConn.Open();
                l_oAdapter.Fill(l_oTable);
                return l_oTable;
            }
        }

        internal static int Execute(WorkgroupInfos p_oWkg, string p_strSql, params object[] p_aValues)
        {
            using (OdbcConnection l_oConn = new OdbcConnection(p_oWkg.ConnectionString))
            using (OdbcCommand l_oCmd = m_Command(l_oConn, p_strSql, p_aValues))
            {
                l_oConn.Open();
                return l_oCmd.ExecuteNonQuery();
            }
        }

        private static OdbcCommand m_Command(OdbcConnection p_oConn, string p_strSql, object[] p_aValues)
        {
            OdbcCommand l_oCmd = new OdbcCommand(p_strSql, p_oConn);
            for (int i = 0; i < p_aValues.Length; i++)
            {
                OdbcParameter l_oParam = new OdbcParameter("p" + i, p_aValues[i] ?? DBNull.Value);
                if (p_aValues[i] is DateTime)
                {
                    l_oParam.OdbcType = OdbcType.DateTime;
                }
                l_oCmd.Parameters.Add(l_oParam);
            }
            return l_oCmd;
        }

        #region Column readers
        internal static string Str(DataRow p_oRow, string p_strCol)
        {
            return p_oRow.IsNull(p_strCol) ? "" : Convert.ToString(p_oRow[p_strCol], CultureInfo.InvariantCulture).Trim();
        }

        internal static int Int(DataRow p_oRow, string p_strCol)
        {
            return p_oRow.IsNull(p_strCol) ? 0 : Convert.ToInt32(p_oRow[p_strCol], CultureInfo.InvariantCulture);
        }

        internal static DateTime Date(DataRow p_oRow, string p_strCol)
        {
            return p_oRow.IsNull(p_strCol) ? DateTime.MinValue : Convert.ToDateTime(p_oRow[p_strCol], CultureInfo.InvariantCulture);
        }
        #endregion
    }
    #endregion
}

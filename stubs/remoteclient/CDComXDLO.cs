// Stand-in for remoteclient.CDComXDLO, the factory of the remote data-link (XDLO) client (a COM library) and the
// session it hands out. The data-link server is replaced by one XML file whose path is in the environment variable
// XDLO_DATALINKS:
//   <datalinks>
//     <workgroup name="WG1">
//       <product name="CS" dba="ODBC string" dbo="ODBC string" users="ODBC string"/>
//     </workgroup>
//   </datalinks>
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace remoteclient
{
    #region Factory
    /// <summary>
    /// Opens client sessions on the data-link server.
    /// </summary>
    public class CDComXDLO
    {
        /// <summary>Environment variable holding the path of the data-link file.</summary>
        private const string _DATALINKS_ENV_ = "XDLO_DATALINKS";

        /// <summary>
        /// Opens a session: reads the data-link file as it stands now.
        /// </summary>
        public IXDLOCOM GetRemoteXDLO()
        {
            string l_strFile = Environment.GetEnvironmentVariable(_DATALINKS_ENV_);
            if (String.IsNullOrWhiteSpace(l_strFile))
            {
                throw new InvalidOperationException("The data-link server is not reachable: environment variable " + _DATALINKS_ENV_ + " is not set.");
            }
            if (!File.Exists(l_strFile))
            {
                throw new FileNotFoundException("The data-link file does not exist.", l_strFile);
            }

            XmlDocument l_oDoc = new XmlDocument();
            l_oDoc.Load(l_strFile);

            List<DataLinksGroup> l_lstGroups = new List<DataLinksGroup>();
            foreach (XmlElement l_oWkGrp in l_oDoc.SelectNodes("/datalinks/workgroup"))
            {
                string l_strWkGrp = l_oWkGrp.GetAttribute("name");
                List<DataLink> l_lstLinks = new List<DataLink>();
                foreach (XmlElement l_oProduct in l_oWkGrp.SelectNodes("product"))
                {
                    Dictionary<string, string> l_dicConnStr = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    foreach (XmlAttribute l_oAttr in l_oProduct.Attributes)
                    {
                        if (l_oAttr.Name != "name")
                        {
                            l_dicConnStr[l_oAttr.Name] = l_oAttr.Value;
                        }
                    }
                    l_lstLinks.Add(new DataLink(l_strWkGrp, l_oProduct.GetAttribute("name"), l_dicConnStr));
                }
                l_lstGroups.Add(new DataLinksGroup(l_strWkGrp, new DataLinks(l_lstLinks)));
            }

            return new XDLOSession(new DataLinksGroups(l_lstGroups));
        }
    }
    #endregion

    #region Session
    internal class XDLOSession : IXDLOCOM
    {
        private DataLinksGroups m_oGroups;

        internal XDLOSession(DataLinksGroups p_oGroups)
        {
            m_oGroups = p_oGroups;
        }

        public IDataLinksGroups GetDLGroups()
        {
            if (m_oGroups == null)
            {
                throw new InvalidOperationException("The data-link session is closed.");
            }
            return m_oGroups;
        }

        public void CloseSession()
        {
            m_oGroups = null;
        }
    }
    #endregion

    #region Workgroups
    internal class DataLinksGroups : IDataLinksGroups
    {
        private readonly List<DataLinksGroup> m_lstGroups;

        internal DataLinksGroups(List<DataLinksGroup> p_lstGroups)
        {
            m_lstGroups = p_lstGroups;
        }

        public int Count
        {
            get { return m_lstGroups.Count; }
        }

        // 1-based, as the COM collection
        public IDataLinksGroup this[int p_iIndex]
        {
            get
            {
                if (p_iIndex < 1 || p_iIndex > m_lstGroups.Count)
                {
                    throw new ArgumentOutOfRangeException("p_iIndex", p_iIndex, "Workgroup index out of range (1 to " + m_lstGroups.Count + ").");
                }
                return m_lstGroups[p_iIndex - 1];
            }
        }

        public IDataLinksGroup Find(string p_strName)
        {
            return m_lstGroups.Find(l_oGrp => String.Equals(l_oGrp.Name, p_strName, StringComparison.OrdinalIgnoreCase));
        }
    }

    internal class DataLinksGroup : IDataLinksGroup
    {
        private readonly string m_strName;
        private readonly DataLinks m_oLinks;

        internal DataLinksGroup(string p_strName, DataLinks p_oLinks)
        {
            m_strName = p_strName;
            m_oLinks = p_oLinks;
        }

        public string Name
        {
            get { return m_strName; }
        }

        public IDataLinks GetDataLinks()
        {
            return m_oLinks;
        }
    }
    #endregion

    #region Data links
    internal class DataLinks : IDataLinks
    {
        private readonly List<DataLink> m_lstLinks;

        internal DataLinks(List<DataLink> p_lstLinks)
        {
            m_lstLinks = p_lstLinks;
        }

        public int Count
        {
            get { return m_lstLinks.Count; }
        }

        public IDataLink Find(string p_strCode)
        {
            return m_lstLinks.Find(l_oLink => String.Equals(l_oLink.Code, p_strCode, StringComparison.OrdinalIgnoreCase));
        }
    }

    internal class DataLink : IDataLink
    {
        private readonly string m_strCode;
        private readonly string m_strGuid;
        private readonly Dictionary<string, string> m_dicConnStr;

        internal DataLink(string p_strWorkgroup, string p_strCode, Dictionary<string, string> p_dicConnStr)
        {
            m_strCode = p_strCode;
            m_dicConnStr = p_dicConnStr;

            // The link keeps the same identity from one read of the file to the next: it is made from the
            // workgroup and product names.
            using (MD5 l_oMd5 = MD5.Create())
            {
                byte[] l_tabHash = l_oMd5.ComputeHash(Encoding.UTF8.GetBytes(p_strWorkgroup.ToUpperInvariant() + "\\" + p_strCode.ToUpperInvariant()));
                m_strGuid = new Guid(l_tabHash).ToString("B").ToUpperInvariant();
            }
        }

        internal string Code
        {
            get { return m_strCode; }
        }

        public string Guid
        {
            get { return m_strGuid; }
        }

        // The ODBC driver of the link, followed by the SQL mode its connection sets, e.g.
        // "MariaDB Unicode;sql_mode=ORACLE": the database then speaks the Oracle dialect.
        public string Provider
        {
            get
            {
                DbConnectionStringBuilder l_oCs = m_GetOwnerConnStr();
                string l_strProvider = l_oCs.ContainsKey("Driver") ? l_oCs["Driver"].ToString().Trim('{', '}') : "";
                if (l_oCs.ContainsKey("InitStmt"))
                {
                    Match l_oMode = Regex.Match(l_oCs["InitStmt"].ToString(), @"sql_mode\s*=\s*'?([A-Za-z0-9_,]+)", RegexOptions.IgnoreCase);
                    if (l_oMode.Success)
                    {
                        l_strProvider += ";sql_mode=" + l_oMode.Groups[1].Value;
                    }
                }
                return l_strProvider;
            }
        }

        public string InitCatalog
        {
            get
            {
                DbConnectionStringBuilder l_oCs = m_GetOwnerConnStr();
                return l_oCs.ContainsKey("Database") ? l_oCs["Database"].ToString() : "";
            }
        }

        public string GetConnStrDBA()
        {
            return GetConnStr("dba");
        }

        public string GetConnStrDBO()
        {
            return GetConnStr("dbo");
        }

        public string GetConnStr(string p_strAccount)
        {
            string l_strConnStr;
            if (!m_dicConnStr.TryGetValue(p_strAccount, out l_strConnStr))
            {
                throw new ArgumentException("Data link " + m_strCode + " has no connection string for the account '" + p_strAccount + "'.", "p_strAccount");
            }
            return l_strConnStr;
        }

        // The schema owner's connection string describes the link (the DBA's when there is none).
        private DbConnectionStringBuilder m_GetOwnerConnStr()
        {
            string l_strConnStr;
            if (!m_dicConnStr.TryGetValue("dbo", out l_strConnStr))
            {
                m_dicConnStr.TryGetValue("dba", out l_strConnStr);
            }
            DbConnectionStringBuilder l_oCs = new DbConnectionStringBuilder(true);
            l_oCs.ConnectionString = l_strConnStr ?? "";
            return l_oCs;
        }
    }
    #endregion
}

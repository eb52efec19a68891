// Stand-in for UMAPILib.UMAPISites / UMAPISite, the sites of the user-management library (UM_SITES): their kind and
// their members (UM_USER_SITES).
using System;
using System.Collections.Generic;
using System.Data;
using static UMAPILib.UmapiEnums;

namespace UMAPILib
{
    #region UMAPISites
    public class UMAPISites : IWorkgroupInfos
    {
        private WorkgroupInfos m_oWkg = null;
        private readonly List<UMAPISite> m_lstSites = new List<UMAPISite>();

        #region Workgroup
        public void CopyWorkgroupInfos(object p_oSource)
        {
            m_oWkg = UMDatabase.InfosOf(p_oSource);
        }

        WorkgroupInfos IWorkgroupInfos.WorkgroupInfos
        {
            get { return m_oWkg ?? (m_oWkg = new WorkgroupInfos(null)); }
        }
        #endregion

        #region Open
        /// <summary>
        /// The list holds every site of the workgroup, of every kind.
        /// </summary>
        public void Open(object p_oDatabase, UMAPIUser p_oUser)
        {
            m_oWkg = UMDatabase.InfosOf(p_oDatabase);
            m_lstSites.Clear();
            foreach (DataRow l_oRow in UMDatabase.Query(m_oWkg, "SELECT SITE_CODE, SITE_TYPE FROM UM_SITES ORDER BY SITE_CODE").Rows)
            {
                m_lstSites.Add(new UMAPISite(m_oWkg, l_oRow));
            }
        }
        #endregion

        #region List
        public int Count
        {
            get { return m_lstSites.Count; }
        }

        public UMAPISite this[int p_iIndex]
        {
            get { return m_lstSites[p_iIndex]; }
        }
        #endregion
    }
    #endregion

    #region UMAPISite
    public class UMAPISite : IWorkgroupInfos
    {
        private WorkgroupInfos m_oWkg;
        private UMAPIUsers m_oUsers = null;

        internal UMAPISite(WorkgroupInfos p_oWkg, DataRow p_oRow)
        {
            m_oWkg = p_oWkg;
            Code = UMDatabase.Str(p_oRow, "SITE_CODE");
            ProfileType = (UmapiUserProfileTypeEnum)UMDatabase.Int(p_oRow, "SITE_TYPE");
        }

        #region Attributes
        public string Code { get; private set; }
        public UmapiUserProfileTypeEnum ProfileType { get; private set; }

        /// <summary>
        /// Members of the site.
        /// </summary>
        public UMAPIUsers Users
        {
            get { return m_oUsers ?? (m_oUsers = new UMAPIUsers(m_oWkg, "UM_USER_SITES", "SITE_CODE", Code)); }
        }
        #endregion

        #region Workgroup
        public void CopyWorkgroupInfos(object p_oSource)
        {
            m_oWkg = UMDatabase.InfosOf(p_oSource);
        }

        WorkgroupInfos IWorkgroupInfos.WorkgroupInfos
        {
            get { return m_oWkg; }
        }
        #endregion
    }
    #endregion
}

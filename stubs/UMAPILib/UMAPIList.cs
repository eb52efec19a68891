// Part of the UMAPILib stand-in: what its lists (UMAPIUsers, UMAPIProfiles, UMAPISites) and its groups of users
// (UMAPIProfile, UMAPISite) share: the workgroup they read, the list with Count and the indexer, the members.
using System;
using System.Collections.Generic;
using System.Data;
using static UMAPILib.UmapiEnums;

namespace UMAPILib
{
    #region UMAPIList
    public abstract class UMAPIList<T> : IWorkgroupInfos
    {
        internal WorkgroupInfos m_oWkg = null;
        internal readonly List<T> m_lstItems = new List<T>();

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

        #region List
        public int Count
        {
            get { return m_lstItems.Count; }
        }

        public T this[int p_iIndex]
        {
            get { return m_lstItems[p_iIndex]; }
        }

        // The list holds one item per row the query gives.
        internal void m_Fill(Func<DataRow, T> p_fItem, string p_strSql, params object[] p_aValues)
        {
            m_lstItems.Clear();
            foreach (DataRow l_oRow in UMDatabase.Query(m_oWkg, p_strSql, p_aValues).Rows)
            {
                m_lstItems.Add(p_fItem(l_oRow));
            }
        }
        #endregion
    }
    #endregion

    #region UMAPIUserGroup
    public abstract class UMAPIUserGroup : IWorkgroupInfos
    {
        internal WorkgroupInfos m_oWkg;
        private readonly string m_strMemberTable;
        private readonly string m_strMemberColumn;
        private UMAPIUsers m_oUsers = null;

        // A profile (members in UM_USER_PROFILES, PROFILE_CODE) or a site (UM_USER_SITES, SITE_CODE).
        internal UMAPIUserGroup(WorkgroupInfos p_oWkg, string p_strMemberTable, string p_strMemberColumn, string p_strCode, int p_iType)
        {
            m_oWkg = p_oWkg;
            m_strMemberTable = p_strMemberTable;
            m_strMemberColumn = p_strMemberColumn;
            Code = p_strCode;
            ProfileType = (UmapiUserProfileTypeEnum)p_iType;
        }

        #region Attributes
        public string Code { get; private set; }
        public UmapiUserProfileTypeEnum ProfileType { get; private set; }

        /// <summary>
        /// Members of the profile or site.
        /// </summary>
        public UMAPIUsers Users
        {
            get { return m_oUsers ?? (m_oUsers = new UMAPIUsers(m_oWkg, m_strMemberTable, m_strMemberColumn, Code)); }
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

// Stand-in for UMAPILib.UMAPIUsers, a list of users of the user-management library: either users of the workgroup
// (UM_USERS) or the members of a profile (UM_USER_PROFILES) or of a site (UM_USER_SITES).
using System;
using System.Collections.Generic;
using System.Data;

namespace UMAPILib
{
    public class UMAPIUsers : UMAPIList<UMAPIUser>
    {
        #region Fields
        // membership list: table, column and code of the profile or site, null for users of the workgroup
        private readonly string m_strMemberTable = null;
        private readonly string m_strMemberColumn = null;
        private readonly string m_strMemberOf = null;
        #endregion

        #region Constructors
        public UMAPIUsers()
        {
        }

        /// <summary>
        /// Members of a profile (UM_USER_PROFILES, PROFILE_CODE) or of a site (UM_USER_SITES, SITE_CODE).
        /// </summary>
        internal UMAPIUsers(WorkgroupInfos p_oWkg, string p_strMemberTable, string p_strMemberColumn, string p_strMemberOf)
        {
            m_oWkg = p_oWkg;
            m_strMemberTable = p_strMemberTable;
            m_strMemberColumn = p_strMemberColumn;
            m_strMemberOf = p_strMemberOf;
            m_Fill(r => UMAPIUser.FromRow(r, m_oWkg), "SELECT " + UMAPIUser._USER_COLUMNS_ + " FROM UM_USERS U, " + m_strMemberTable + " M " +
                "WHERE M.USER_CODE = U.USER_CODE AND M." + m_strMemberColumn + " = ? ORDER BY U.USER_CODE", m_strMemberOf);
        }
        #endregion

        #region Open
        /// <summary>
        /// The list holds the one user of that code, or nobody when he does not exist.
        /// </summary>
        public void OpenSingleUser(object p_oDatabase, UMAPIUser p_oUser, string p_strCode)
        {
            m_oWkg = UMDatabase.InfosOf(p_oDatabase);
            m_Fill(r => UMAPIUser.FromRow(r, m_oWkg), "SELECT " + UMAPIUser._USER_COLUMNS_ + " FROM UM_USERS U WHERE U.USER_CODE = ?", p_strCode ?? "");
        }

        /// <summary>
        /// The list holds every user of the workgroup.
        /// </summary>
        public void Open(object p_oDatabase, UMAPIUser p_oUser)
        {
            m_oWkg = UMDatabase.InfosOf(p_oDatabase);
            m_Fill(r => UMAPIUser.FromRow(r, m_oWkg), "SELECT " + UMAPIUser._USER_COLUMNS_ + " FROM UM_USERS U ORDER BY U.USER_CODE");
        }
        #endregion

        #region List
        /// <summary>
        /// Users of the workgroup: creates the user (with his password when he has one).
        /// Members: creates the user when he does not exist yet, then makes him a member.
        /// The list keeps a copy of the user's values at this moment.
        /// </summary>
        public void Add(UMAPIUser p_oUser)
        {
            UMAPIUser l_oUser = p_oUser.CopyFor(m_oWkg);
            WorkgroupInfos l_oWkg = l_oUser.WorkgroupInfos;
            if (m_strMemberTable == null)
            {
                l_oUser.Insert(l_oWkg);
            }
            else
            {
                if (UMDatabase.Query(l_oWkg, "SELECT USER_CODE FROM UM_USERS WHERE USER_CODE = ?", l_oUser.Code).Rows.Count == 0)
                {
                    l_oUser.Insert(l_oWkg);
                }
                if (UMDatabase.Query(l_oWkg, "SELECT USER_CODE FROM " + m_strMemberTable + " WHERE USER_CODE = ? AND " + m_strMemberColumn + " = ?", l_oUser.Code, m_strMemberOf).Rows.Count == 0)
                {
                    UMDatabase.Execute(l_oWkg, "INSERT INTO " + m_strMemberTable + " (USER_CODE, " + m_strMemberColumn + ") VALUES (?, ?)", l_oUser.Code, m_strMemberOf);
                }
            }
            m_lstItems.Add(l_oUser);
        }

        /// <summary>
        /// Members: the user at that index leaves the profile or site. Users of the workgroup: the user is deleted
        /// with his memberships and sessions.
        /// </summary>
        public void Remove(int p_iIndex)
        {
            UMAPIUser l_oUser = m_lstItems[p_iIndex];
            WorkgroupInfos l_oWkg = m_oWkg ?? l_oUser.WorkgroupInfos;
            if (m_strMemberTable == null)
            {
                UMDatabase.Execute(l_oWkg, "DELETE FROM UM_USER_PROFILES WHERE USER_CODE = ?", l_oUser.Code);
                UMDatabase.Execute(l_oWkg, "DELETE FROM UM_USER_SITES WHERE USER_CODE = ?", l_oUser.Code);
                UMDatabase.Execute(l_oWkg, "DELETE FROM UM_WEB_SESSIONS WHERE USER_CODE = ?", l_oUser.Code);
                UMDatabase.Execute(l_oWkg, "DELETE FROM UM_USERS WHERE USER_CODE = ?", l_oUser.Code);
            }
            else
            {
                UMDatabase.Execute(l_oWkg, "DELETE FROM " + m_strMemberTable + " WHERE USER_CODE = ? AND " + m_strMemberColumn + " = ?", l_oUser.Code, m_strMemberOf);
            }
            m_lstItems.RemoveAt(p_iIndex);
        }
        #endregion
    }
}

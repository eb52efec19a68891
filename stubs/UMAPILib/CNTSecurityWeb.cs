// Stand-in for UMAPILib.CNTSecurityWeb, the directory side of the user-management library. There is no directory
// here: the members of the directory (AD) groups and of the OpenID Connect (casado) groups are rows of
// UM_GROUP_MEMBERS.
using System;
using System.Collections.Generic;
using System.Data;

namespace UMAPILib
{
    public class CNTSecurityWeb
    {
        private readonly UMAPIUser m_oUser;

        #region Constructor
        public CNTSecurityWeb(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }
        #endregion

        #region GroupUsers
        /// <summary>
        /// Members (account names) of a directory group, or of an OpenID Connect group when p_bCasado.
        /// Null when the group cannot be read: unknown to the directory, or the directory cannot be reached.
        /// </summary>
        public List<string> GroupUsers(string p_strGroup, bool p_bCasado)
        {
            try
            {
                DataTable l_oTable = UMDatabase.Query(m_oUser.WorkgroupInfos,
                    "SELECT USER_CODE FROM UM_GROUP_MEMBERS WHERE GROUP_CODE = ? AND CASADO = ? ORDER BY USER_CODE",
                    p_strGroup, p_bCasado ? 1 : 0);
                if (l_oTable.Rows.Count == 0)
                {
                    return null;
                }
                List<string> l_lstUsers = new List<string>();
                foreach (DataRow l_oRow in l_oTable.Rows)
                {
                    l_lstUsers.Add(UMDatabase.Str(l_oRow, "USER_CODE"));
                }
                return l_lstUsers;
            }
            catch (Exception)
            {
                return null;
            }
        }
        #endregion
    }
}

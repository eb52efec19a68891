// Stand-in for UMAPILib.UMAPISites / UMAPISite, the sites of the user-management library (UM_SITES): their kind and
// their members (UM_USER_SITES).
using System;
using System.Collections.Generic;
using System.Data;

namespace UMAPILib
{
    #region UMAPISites
    public class UMAPISites : UMAPIList<UMAPISite>
    {
        #region Open
        /// <summary>
        /// The list holds every site of the workgroup, of every kind.
        /// </summary>
        public void Open(object p_oDatabase, UMAPIUser p_oUser)
        {
            m_oWkg = UMDatabase.InfosOf(p_oDatabase);
            m_Fill(r => new UMAPISite(m_oWkg, r), "SELECT SITE_CODE, SITE_TYPE FROM UM_SITES ORDER BY SITE_CODE");
        }
        #endregion
    }
    #endregion

    #region UMAPISite
    public class UMAPISite : UMAPIUserGroup
    {
        internal UMAPISite(WorkgroupInfos p_oWkg, DataRow p_oRow)
            : base(p_oWkg, "UM_USER_SITES", "SITE_CODE", UMDatabase.Str(p_oRow, "SITE_CODE"), UMDatabase.Int(p_oRow, "SITE_TYPE"))
        {
        }
    }
    #endregion
}

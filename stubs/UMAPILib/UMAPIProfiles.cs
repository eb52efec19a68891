// Stand-in for UMAPILib.UMAPIProfiles / UMAPIProfile, the profiles of the user-management library (UM_PROFILES):
// their kind, their members (UM_USER_PROFILES) and their rights (UM_PROFILES_FUNCTIONS).
using System;
using System.Collections.Generic;
using System.Data;

namespace UMAPILib
{
    #region UMAPIProfiles
    public class UMAPIProfiles : UMAPIList<UMAPIProfile>
    {
        private const string _PROFILE_COLUMNS_ = "P.PROFILE_CODE, P.PROFILE_TYPE, P.FEDERATION_TENANT, P.FEDERATION_SYNC_PROFILE";

        #region Open
        /// <summary>
        /// The list holds every profile of the workgroup, of every kind.
        /// </summary>
        public void Open(object p_oDatabase, UMAPIUser p_oUser)
        {
            m_oWkg = UMDatabase.InfosOf(p_oDatabase);
            m_Fill("SELECT " + _PROFILE_COLUMNS_ + " FROM UM_PROFILES P ORDER BY P.PROFILE_CODE");
        }

        /// <summary>
        /// Profiles a user belongs to.
        /// </summary>
        internal static UMAPIProfiles OfUser(WorkgroupInfos p_oWkg, string p_strUser)
        {
            UMAPIProfiles l_oProfiles = new UMAPIProfiles();
            l_oProfiles.m_oWkg = p_oWkg;
            l_oProfiles.m_Fill("SELECT " + _PROFILE_COLUMNS_ + " FROM UM_PROFILES P, UM_USER_PROFILES M " +
                "WHERE M.PROFILE_CODE = P.PROFILE_CODE AND M.USER_CODE = ? ORDER BY P.PROFILE_CODE", p_strUser ?? "");
            return l_oProfiles;
        }

        private void m_Fill(string p_strSql, params object[] p_aValues)
        {
            m_Fill(r => new UMAPIProfile(m_oWkg, r), p_strSql, p_aValues);
        }
        #endregion

        #region List
        /// <summary>
        /// Deletes the profile: its memberships, rights and perimeters, then itself.
        /// </summary>
        public void Remove(string p_strCode)
        {
            foreach (string l_strTable in new string[] { "UM_USER_PROFILES", "UM_PROFILES_FUNCTIONS", "UM_PROFILES_ACCOUNT", "UM_PROFILES_BANK", "UM_PROFILES_ENTITY", "UM_PROFILES_ORIGIN", "UM_PROFILES" })
            {
                UMDatabase.Execute(m_oWkg, "DELETE FROM " + l_strTable + " WHERE PROFILE_CODE = ?", p_strCode);
            }
            m_lstItems.RemoveAll(p => String.Compare(p.Code, p_strCode, true) == 0);
        }
        #endregion
    }
    #endregion

    #region UMAPIProfile
    public class UMAPIProfile : UMAPIUserGroup
    {
        internal UMAPIProfile(WorkgroupInfos p_oWkg, DataRow p_oRow)
            : base(p_oWkg, "UM_USER_PROFILES", "PROFILE_CODE", UMDatabase.Str(p_oRow, "PROFILE_CODE"), UMDatabase.Int(p_oRow, "PROFILE_TYPE"))
        {
            FederationTenant = UMDatabase.Str(p_oRow, "FEDERATION_TENANT");
            FederationSyncProfile = UMDatabase.Str(p_oRow, "FEDERATION_SYNC_PROFILE");
        }

        #region Attributes
        // federated profile: the tenant workgroup and the profile of the tenant it mirrors
        public string FederationTenant { get; private set; }
        public string FederationSyncProfile { get; private set; }
        #endregion

        #region Rights
        /// <summary>
        /// Gives this profile the rights of profile p_strProfile of the database p_strCatalog (a catalog prefix
        /// as the caller quotes it, "" for this database), in place of its own.
        /// </summary>
        public void CopyPermissionsFromProfile(string p_strProfile, string p_strCatalog)
        {
            string l_strPrefix = String.IsNullOrEmpty(p_strCatalog) ? "" : p_strCatalog + ".";
            UMDatabase.Execute(m_oWkg, "DELETE FROM UM_PROFILES_FUNCTIONS WHERE PROFILE_CODE = ?", Code);
            UMDatabase.Execute(m_oWkg,
                "INSERT INTO UM_PROFILES_FUNCTIONS (PROFILE_CODE, FUNCTION_ID) SELECT ?, FUNCTION_ID FROM " + l_strPrefix + "UM_PROFILES_FUNCTIONS WHERE PROFILE_CODE = ?",
                Code, p_strProfile);
        }
        #endregion
    }
    #endregion
}

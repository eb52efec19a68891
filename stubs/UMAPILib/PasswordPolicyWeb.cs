// Stand-in for UMAPILib.PasswordPolicyWeb, the security policy of a workgroup as the web services read it: the
// four-eyes and activation flags of each screen, read from the row of UM_PASSWORD_POLICY.
using System;
using System.Data;

namespace UMAPILib
{
    public class PasswordPolicyWeb
    {
        private readonly DataRow m_oRow;

        #region Constructor
        public PasswordPolicyWeb(UMAPIUser p_oUser)
        {
            m_oRow = Read(p_oUser.WorkgroupInfos);
        }
        #endregion

        #region Four eyes
        public bool FourEyesConception { get { return m_Flag("FOUREYES_CONCEPTION"); } }
        public bool FourEyesCorrespondances { get { return m_Flag("FOUREYES_CORRESPONDANCES"); } }
        public bool FourEyesBankreport { get { return m_Flag("FOUREYES_BANKREPORT"); } }
        public bool FourEyesBankexport { get { return m_Flag("FOUREYES_BANKEXPORT"); } }
        public bool FourEyesBankdelete { get { return m_Flag("FOUREYES_BANKDELETE"); } }
        public bool FourEyesBlacklist { get { return m_Flag("FOUREYES_BLACKLIST"); } }
        #endregion

        #region Activation
        public bool ActivateBankreport { get { return m_Flag("ACTIVATE_BANKREPORT"); } }
        public bool ActivateBankexport { get { return m_Flag("ACTIVATE_BANKEXPORT"); } }
        public bool ActivateBankdelete { get { return m_Flag("ACTIVATE_BANKDELETE"); } }
        public bool ActivateBlacklist { get { return m_Flag("ACTIVATE_BLACKLIST"); } }
        public bool ActivateWorkflow { get { return m_Flag("ACTIVATE_WORKFLOW"); } }
        public bool ActivateCtrlproc { get { return m_Flag("ACTIVATE_CTRLPROC"); } }
        #endregion

        #region Internals
        /// <summary>
        /// The policy row of the workgroup, null when the workgroup has none (every flag off, defaults elsewhere).
        /// </summary>
        internal static DataRow Read(WorkgroupInfos p_oWkg)
        {
            DataTable l_oTable = UMDatabase.Query(p_oWkg, "SELECT * FROM UM_PASSWORD_POLICY");
            return l_oTable.Rows.Count > 0 ? l_oTable.Rows[0] : null;
        }

        private bool m_Flag(string p_strColumn)
        {
            return m_oRow != null && UMDatabase.Int(m_oRow, p_strColumn) != 0;
        }
        #endregion
    }
}

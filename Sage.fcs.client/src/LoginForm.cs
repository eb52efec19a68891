using System;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Sign-in dialog of DoLoginForm: workgroup, user and password. OK closes it with
    /// DialogResult.OK; the caller reads the three values.
    /// </summary>
    internal class LoginForm : FieldsForm
    {
        #region Controls
        private TextBox txtWorkgroup;
        private TextBox txtUser;
        private TextBox txtPassword;
        #endregion

        #region Constructor
        public LoginForm(string p_strLoginProductID, string p_strVersion, string p_strAppName, LanguageID p_eLanguage)
        {
            this.SuspendLayout();
            m_AddLabel("lblProduct", "Product : " + p_strLoginProductID, 12);
            this.txtWorkgroup = m_AddField("Workgroup", "Workgroup", 42, 90, false);
            this.txtUser = m_AddField("User", "User", 72, 90, false);
            this.txtPassword = m_AddField("Password", "Password", 102, 90, true);
            m_EndLayout("LoginForm", p_strAppName + " " + p_strVersion + " - Login", 140);
        }
        #endregion

        #region Values
        public string Workgroup
        {
            get { return txtWorkgroup.Text; }
        }

        public string User
        {
            get { return txtUser.Text; }
        }

        public string Password
        {
            get { return txtPassword.Text; }
        }
        #endregion
    }
}

using System;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Password change dialog of PasswordUpdatingByActionForm: old and new password. OK closes it
    /// with DialogResult.OK; the caller reads the two values.
    /// </summary>
    internal class PasswordForm : FieldsForm
    {
        #region Controls
        private TextBox txtOldPassword;
        private TextBox txtNewPassword;
        #endregion

        #region Constructor
        public PasswordForm(string p_strUser)
        {
            this.SuspendLayout();
            m_AddLabel("lblUser", "User : " + p_strUser, 12);
            this.txtOldPassword = m_AddField("OldPassword", "Old password", 42, 100, true);
            this.txtNewPassword = m_AddField("NewPassword", "New password", 72, 100, true);
            m_EndLayout("PasswordForm", "Password updating", 110);
        }
        #endregion

        #region Values
        public string OldPassword
        {
            get { return txtOldPassword.Text; }
        }

        public string NewPassword
        {
            get { return txtNewPassword.Text; }
        }
        #endregion
    }
}

using System;
using System.Drawing;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Password change dialog of PasswordUpdatingByActionForm: old and new password. OK closes it
    /// with DialogResult.OK; the caller reads the two values.
    /// </summary>
    internal class PasswordForm : Form
    {
        #region Controls
        private Label lblUser;
        private Label lblOldPassword;
        private Label lblNewPassword;
        private TextBox txtOldPassword;
        private TextBox txtNewPassword;
        private Button btnOK;
        private Button btnCancel;
        #endregion

        #region Constructor
        public PasswordForm(string p_strUser)
        {
            InitializeComponent();
            this.lblUser.Text = "User : " + p_strUser;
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

        #region Initialize Component
        private void InitializeComponent()
        {
            this.lblUser = new Label();
            this.lblOldPassword = new Label();
            this.lblNewPassword = new Label();
            this.txtOldPassword = new TextBox();
            this.txtNewPassword = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();

            this.lblUser.Location = new Point(12, 12);
            this.lblUser.Size = new Size(300, 20);
            this.lblUser.Name = "lblUser";

            this.lblOldPassword.Location = new Point(12, 44);
            this.lblOldPassword.Size = new Size(100, 20);
            this.lblOldPassword.Name = "lblOldPassword";
            this.lblOldPassword.Text = "Old password";
            this.txtOldPassword.Location = new Point(120, 42);
            this.txtOldPassword.Size = new Size(190, 20);
            this.txtOldPassword.Name = "txtOldPassword";
            this.txtOldPassword.PasswordChar = '*';
            this.txtOldPassword.TabIndex = 0;

            this.lblNewPassword.Location = new Point(12, 74);
            this.lblNewPassword.Size = new Size(100, 20);
            this.lblNewPassword.Name = "lblNewPassword";
            this.lblNewPassword.Text = "New password";
            this.txtNewPassword.Location = new Point(120, 72);
            this.txtNewPassword.Size = new Size(190, 20);
            this.txtNewPassword.Name = "txtNewPassword";
            this.txtNewPassword.PasswordChar = '*';
            this.txtNewPassword.TabIndex = 1;

            this.btnOK.Location = new Point(154, 110);
            this.btnOK.Size = new Size(75, 23);
            this.btnOK.Name = "btnOK";
            this.btnOK.Text = "OK";
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.TabIndex = 2;

            this.btnCancel.Location = new Point(235, 110);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Text = "Cancel";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.TabIndex = 3;

            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(324, 146);
            this.Controls.AddRange(new Control[] { lblUser, lblOldPassword, txtOldPassword, lblNewPassword, txtNewPassword, btnOK, btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PasswordForm";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Password updating";
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}

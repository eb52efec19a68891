using System;
using System.Drawing;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Sign-in dialog of DoLoginForm: workgroup, user and password. OK closes it with
    /// DialogResult.OK; the caller reads the three values.
    /// </summary>
    internal class LoginForm : Form
    {
        #region Controls
        private Label lblProduct;
        private Label lblWorkgroup;
        private Label lblUser;
        private Label lblPassword;
        private TextBox txtWorkgroup;
        private TextBox txtUser;
        private TextBox txtPassword;
        private Button btnOK;
        private Button btnCancel;
        #endregion

        #region Constructor
        public LoginForm(string p_strLoginProductID, string p_strVersion, string p_strAppName, LanguageID p_eLanguage)
        {
            InitializeComponent();
            this.Text = p_strAppName + " " + p_strVersion + " - Login";
            this.lblProduct.Text = "Product : " + p_strLoginProductID;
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

        #region Initialize Component
        private void InitializeComponent()
        {
            this.lblProduct = new Label();
            this.lblWorkgroup = new Label();
            this.lblUser = new Label();
            this.lblPassword = new Label();
            this.txtWorkgroup = new TextBox();
            this.txtUser = new TextBox();
            this.txtPassword = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();

            this.lblProduct.Location = new Point(12, 12);
            this.lblProduct.Size = new Size(300, 20);
            this.lblProduct.Name = "lblProduct";

            this.lblWorkgroup.Location = new Point(12, 44);
            this.lblWorkgroup.Size = new Size(90, 20);
            this.lblWorkgroup.Name = "lblWorkgroup";
            this.lblWorkgroup.Text = "Workgroup";
            this.txtWorkgroup.Location = new Point(110, 42);
            this.txtWorkgroup.Size = new Size(200, 20);
            this.txtWorkgroup.Name = "txtWorkgroup";
            this.txtWorkgroup.TabIndex = 0;

            this.lblUser.Location = new Point(12, 74);
            this.lblUser.Size = new Size(90, 20);
            this.lblUser.Name = "lblUser";
            this.lblUser.Text = "User";
            this.txtUser.Location = new Point(110, 72);
            this.txtUser.Size = new Size(200, 20);
            this.txtUser.Name = "txtUser";
            this.txtUser.TabIndex = 1;

            this.lblPassword.Location = new Point(12, 104);
            this.lblPassword.Size = new Size(90, 20);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Text = "Password";
            this.txtPassword.Location = new Point(110, 102);
            this.txtPassword.Size = new Size(200, 20);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.PasswordChar = '*';
            this.txtPassword.TabIndex = 2;

            this.btnOK.Location = new Point(154, 140);
            this.btnOK.Size = new Size(75, 23);
            this.btnOK.Name = "btnOK";
            this.btnOK.Text = "OK";
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.TabIndex = 3;

            this.btnCancel.Location = new Point(235, 140);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Text = "Cancel";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.TabIndex = 4;

            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(324, 176);
            this.Controls.AddRange(new Control[] { lblProduct, lblWorkgroup, txtWorkgroup, lblUser, txtUser, lblPassword, txtPassword, btnOK, btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LoginForm";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}

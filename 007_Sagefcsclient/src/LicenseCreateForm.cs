using System;
using System.Drawing;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Licence creation dialog of LicenseCreateForm: product, client and licence key. OK closes it
    /// with DialogResult.OK; the caller reads the three values.
    /// </summary>
    internal class LicenseCreateForm : Form
    {
        #region Controls
        private Label lblProduct;
        private Label lblClient;
        private Label lblLicence;
        private TextBox txtProduct;
        private TextBox txtClient;
        private TextBox txtLicence;
        private Button btnOK;
        private Button btnCancel;
        #endregion

        #region Constructor
        public LicenseCreateForm()
        {
            InitializeComponent();
        }
        #endregion

        #region Values
        public string Product
        {
            get { return txtProduct.Text; }
        }

        public string Client
        {
            get { return txtClient.Text; }
        }

        public string Licence
        {
            get { return txtLicence.Text; }
        }
        #endregion

        #region Initialize Component
        private void InitializeComponent()
        {
            this.lblProduct = new Label();
            this.lblClient = new Label();
            this.lblLicence = new Label();
            this.txtProduct = new TextBox();
            this.txtClient = new TextBox();
            this.txtLicence = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();

            this.lblProduct.Location = new Point(12, 14);
            this.lblProduct.Size = new Size(90, 20);
            this.lblProduct.Name = "lblProduct";
            this.lblProduct.Text = "Product";
            this.txtProduct.Location = new Point(110, 12);
            this.txtProduct.Size = new Size(200, 20);
            this.txtProduct.Name = "txtProduct";
            this.txtProduct.TabIndex = 0;

            this.lblClient.Location = new Point(12, 44);
            this.lblClient.Size = new Size(90, 20);
            this.lblClient.Name = "lblClient";
            this.lblClient.Text = "Client";
            this.txtClient.Location = new Point(110, 42);
            this.txtClient.Size = new Size(200, 20);
            this.txtClient.Name = "txtClient";
            this.txtClient.TabIndex = 1;

            this.lblLicence.Location = new Point(12, 74);
            this.lblLicence.Size = new Size(90, 20);
            this.lblLicence.Name = "lblLicence";
            this.lblLicence.Text = "Licence";
            this.txtLicence.Location = new Point(110, 72);
            this.txtLicence.Size = new Size(200, 20);
            this.txtLicence.Name = "txtLicence";
            this.txtLicence.TabIndex = 2;

            this.btnOK.Location = new Point(154, 110);
            this.btnOK.Size = new Size(75, 23);
            this.btnOK.Name = "btnOK";
            this.btnOK.Text = "OK";
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.TabIndex = 3;

            this.btnCancel.Location = new Point(235, 110);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Text = "Cancel";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.TabIndex = 4;

            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(324, 146);
            this.Controls.AddRange(new Control[] { lblProduct, txtProduct, lblClient, txtClient, lblLicence, txtLicence, btnOK, btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LicenseCreateForm";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "License creation";
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}

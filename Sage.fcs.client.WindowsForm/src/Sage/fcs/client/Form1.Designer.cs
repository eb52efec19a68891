namespace Sage.fcs.client
{
    partial class Form1
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            this.button1 = new System.Windows.Forms.Button();
            this.cbActionList = new System.Windows.Forms.ComboBox();
            this.resultDisplayTxtBox = new System.Windows.Forms.RichTextBox();
            this.cbLoginProductList = new System.Windows.Forms.ComboBox();
            this.cbDatabaseOwner = new System.Windows.Forms.ComboBox();
            this.cbLicenseProductList = new System.Windows.Forms.ComboBox();
            this.cbDbProductList = new System.Windows.Forms.ComboBox();
            this.SuspendLayout();
            // 
            // button1
            // 
            this.button1.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button1.Location = new System.Drawing.Point(281, 31);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(75, 23);
            this.button1.TabIndex = 0;
            this.button1.Text = "OK";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // cbActionList
            // 
            this.cbActionList.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cbActionList.FormattingEnabled = true;
            this.cbActionList.Items.AddRange(new object[] {
            "Login form (get token)",
            "Login (get token)",
            "Token suppression",
            "Password updating by action form",
            "Password updating by action",
            "Function rights",
            "Password infos",
            "License list",
            "License details",
            "License create form",
            "------------------------",
            "Connection string",
            "------------------------",
            "Product list",
            "Family list",
            "Format list",
            "Project list",
            "Work list",
            "------------------------",
            "Workgroup list",
            "Profile list",
            "User list",
            "------------------------",
            "TranscoTable list",
            "------------------------",
            "Conversion"});
            this.cbActionList.Location = new System.Drawing.Point(24, 60);
            this.cbActionList.Name = "cbActionList";
            this.cbActionList.Size = new System.Drawing.Size(245, 21);
            this.cbActionList.TabIndex = 1;
            this.cbActionList.Text = "Choose a request...";
            this.cbActionList.SelectedIndexChanged += new System.EventHandler(this.comboActionList_SelectedIndexChanged);
            // 
            // resultDisplayTxtBox
            // 
            this.resultDisplayTxtBox.Location = new System.Drawing.Point(25, 163);
            this.resultDisplayTxtBox.Name = "resultDisplayTxtBox";
            this.resultDisplayTxtBox.Size = new System.Drawing.Size(486, 439);
            this.resultDisplayTxtBox.TabIndex = 2;
            this.resultDisplayTxtBox.Text = "";
            // 
            // cbLoginProductList
            // 
            this.cbLoginProductList.FormattingEnabled = true;
            this.cbLoginProductList.Items.AddRange(new object[] {
            "XCS",
            "XBE",
            "XBESign",
            "U2",
            "U2Sign",
            "U2Com"});
            this.cbLoginProductList.Location = new System.Drawing.Point(25, 33);
            this.cbLoginProductList.Name = "cbLoginProductList";
            this.cbLoginProductList.Size = new System.Drawing.Size(244, 21);
            this.cbLoginProductList.Sorted = true;
            this.cbLoginProductList.TabIndex = 3;
            this.cbLoginProductList.Text = "Choose a login product";
            // 
            // cbDatabaseOwner
            // 
            this.cbDatabaseOwner.Enabled = false;
            this.cbDatabaseOwner.FormattingEnabled = true;
            this.cbDatabaseOwner.Items.AddRange(new object[] {
            "DBO",
            "DBA",
            "USERS"});
            this.cbDatabaseOwner.Location = new System.Drawing.Point(24, 97);
            this.cbDatabaseOwner.Name = "cbDatabaseOwner";
            this.cbDatabaseOwner.Size = new System.Drawing.Size(244, 21);
            this.cbDatabaseOwner.TabIndex = 4;
            this.cbDatabaseOwner.Text = "Choose a database owner";
            // 
            // cbLicenseProductList
            // 
            this.cbLicenseProductList.Enabled = false;
            this.cbLicenseProductList.FormattingEnabled = true;
            this.cbLicenseProductList.Items.AddRange(new object[] {
            "FORMATS",
            "U2",
            "PDS",
            "BCP",
            "CONVERTERS",
            "SXA"});
            this.cbLicenseProductList.Location = new System.Drawing.Point(286, 97);
            this.cbLicenseProductList.Name = "cbLicenseProductList";
            this.cbLicenseProductList.Size = new System.Drawing.Size(244, 21);
            this.cbLicenseProductList.Sorted = true;
            this.cbLicenseProductList.TabIndex = 5;
            this.cbLicenseProductList.Text = "Choose a license product";
            // 
            // cbDbProductList
            // 
            this.cbDbProductList.Enabled = false;
            this.cbDbProductList.FormattingEnabled = true;
            this.cbDbProductList.Items.AddRange(new object[] {
            "CS",
            "U2",
            "DWH",
            "BCP",
            "PDS",
            "P5",
            "NEXT",
            "NFS"});
            this.cbDbProductList.Location = new System.Drawing.Point(24, 124);
            this.cbDbProductList.Name = "cbDbProductList";
            this.cbDbProductList.Size = new System.Drawing.Size(244, 21);
            this.cbDbProductList.Sorted = true;
            this.cbDbProductList.TabIndex = 6;
            this.cbDbProductList.Text = "Choose a database product";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.ClientSize = new System.Drawing.Size(542, 620);
            this.Controls.Add(this.cbDbProductList);
            this.Controls.Add(this.cbLicenseProductList);
            this.Controls.Add(this.cbDatabaseOwner);
            this.Controls.Add(this.cbLoginProductList);
            this.Controls.Add(this.resultDisplayTxtBox);
            this.Controls.Add(this.cbActionList);
            this.Controls.Add(this.button1);
            this.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "SageFcsClient interface tester";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.ComboBox cbActionList;
        private System.Windows.Forms.RichTextBox resultDisplayTxtBox;
        private System.Windows.Forms.ComboBox cbLoginProductList;
        private System.Windows.Forms.ComboBox cbDatabaseOwner;
        private System.Windows.Forms.ComboBox cbLicenseProductList;
        private System.Windows.Forms.ComboBox cbDbProductList;
    }
}

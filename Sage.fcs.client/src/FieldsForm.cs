using System;
using System.Drawing;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Dialog of LoginForm, LicenseCreateForm and PasswordForm: rows of a label and its text box,
    /// OK and Cancel below them. OK closes it with DialogResult.OK, Cancel with DialogResult.Cancel.
    /// </summary>
    internal class FieldsForm : Form
    {
        #region Controls
        private int m_iTabIndex = 0;
        #endregion

        #region Rows
        // A label alone on its row (the product or the user the dialog is for).
        protected Label m_AddLabel(string p_strName, string p_strText, int p_iTop)
        {
            Label l_oLabel = new Label();
            l_oLabel.Location = new Point(12, p_iTop);
            l_oLabel.Size = new Size(300, 20);
            l_oLabel.Name = p_strName;
            l_oLabel.Text = p_strText;
            this.Controls.Add(l_oLabel);
            return l_oLabel;
        }

        // A label and its text box; the text box starts p_iLabelWidth + 20 from the left and ends at 310.
        protected TextBox m_AddField(string p_strName, string p_strText, int p_iTop, int p_iLabelWidth, bool p_bPassword)
        {
            Label l_oLabel = new Label();
            l_oLabel.Location = new Point(12, p_iTop + 2);
            l_oLabel.Size = new Size(p_iLabelWidth, 20);
            l_oLabel.Name = "lbl" + p_strName;
            l_oLabel.Text = p_strText;

            TextBox l_oText = new TextBox();
            l_oText.Location = new Point(p_iLabelWidth + 20, p_iTop);
            l_oText.Size = new Size(290 - p_iLabelWidth, 20);
            l_oText.Name = "txt" + p_strName;
            if (p_bPassword)
                l_oText.PasswordChar = '*';
            l_oText.TabIndex = m_iTabIndex++;

            this.Controls.Add(l_oLabel);
            this.Controls.Add(l_oText);
            return l_oText;
        }

        // OK and Cancel at p_iTop, then the dialog itself.
        protected void m_EndLayout(string p_strName, string p_strText, int p_iTop)
        {
            Button l_oOK = new Button();
            l_oOK.Location = new Point(154, p_iTop);
            l_oOK.Size = new Size(75, 23);
            l_oOK.Name = "btnOK";
            l_oOK.Text = "OK";
            l_oOK.DialogResult = DialogResult.OK;
            l_oOK.TabIndex = m_iTabIndex++;

            Button l_oCancel = new Button();
            l_oCancel.Location = new Point(235, p_iTop);
            l_oCancel.Size = new Size(75, 23);
            l_oCancel.Name = "btnCancel";
            l_oCancel.Text = "Cancel";
            l_oCancel.DialogResult = DialogResult.Cancel;
            l_oCancel.TabIndex = m_iTabIndex++;

            this.Controls.Add(l_oOK);
            this.Controls.Add(l_oCancel);
            this.AcceptButton = l_oOK;
            this.CancelButton = l_oCancel;
            this.ClientSize = new Size(324, p_iTop + 36);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = p_strName;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = p_strText;
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}

using System;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    /// <summary>
    /// Licence creation dialog of LicenseCreateForm: product, client and licence key. OK closes it
    /// with DialogResult.OK; the caller reads the three values.
    /// </summary>
    internal class LicenseCreateForm : FieldsForm
    {
        #region Controls
        private TextBox txtProduct;
        private TextBox txtClient;
        private TextBox txtLicence;
        #endregion

        #region Constructor
        public LicenseCreateForm()
        {
            this.SuspendLayout();
            this.txtProduct = m_AddField("Product", "Product", 12, 90, false);
            this.txtClient = m_AddField("Client", "Client", 42, 90, false);
            this.txtLicence = m_AddField("Licence", "Licence", 72, 90, false);
            m_EndLayout("LicenseCreateForm", "License creation", 110);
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
    }
}

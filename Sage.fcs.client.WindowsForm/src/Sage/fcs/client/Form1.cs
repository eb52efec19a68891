using System;
using System.ComponentModel;
using System.Web.Script.Serialization;
using System.Windows.Forms;

namespace Sage.fcs.client
{
    public partial class Form1 : Form
    {

        #region Initialize Component
        /// <summary>
        /// The constructor only builds the designer controls; the client, serializer and Tools
        /// instances are created by the field initializers below, which run before this body.
        /// </summary>
        public Form1()
        {
            InitializeComponent();
        }

        #region Global variables declaration
        // SageFcsClient declaration
        public ISageFcsClient m_oSageFcsClient = new SageFcsClient();
        // Serializer declaration : convert the result into a readable format
        JavaScriptSerializer m_oJsonSerializer = new JavaScriptSerializer();
        // Tools class decalaration
        Tools m_oTools = new Tools();
        // Variable to store the name of desired action
        private string m_strAction = "";
        // Variable to store the name of desired login product
        private string m_strLoginProduct = "";
        // Variable to store the name of desired license product
        private string m_strLicenseProduct = "";
        // Variable to store the name of desired database product
        private string m_strDbProduct = "";
        #endregion

        #region Methods

        // Execute an action according to the user choice in the drop down menu 
        public void button1_Click(object sender, EventArgs e)
        {
            // Get the selected action and execute the appropriate actions
            if (cbActionList.SelectedItem == null)
            {
                // The combo starts on its placeholder text, which is not an item, so SelectedItem
                // stays null until the user picks an entry.
                MessageBox.Show("Choose an action");
            }
            else
            {
                // The cases match the exact item strings from the designer list, and there is no
                // default branch, so an item renamed on one side only makes its action do nothing.
                m_strAction = cbActionList.SelectedItem.ToString();
                switch (m_strAction)
                {
                    // The separator string appears several times in the list; every copy lands
                    // here and sends no request.
                    case "------------------------": // Nothing
                        cbActionList.Update();
                        break;

                    // The login product text is passed on to doLoginForm, which maps it to an ID
                    // through m_oTools.getLoginProductID.
                    case "Login form (get token)":// Login form
                                                  // first check if some products lists are empty
                        if (cbLoginProductList.SelectedItem == null)
                        {
                            MessageBox.Show("Choose a login product");
                        }
                        else
                        {
                            m_strLoginProduct = cbLoginProductList.SelectedItem.ToString();
                            doLoginForm(true, m_strLoginProduct);
                        }
                        break;

                    // Like the form login, this refuses to run until a login product is picked.
                    case "Login (get token)": // Login
                                              // first check if some products lists are empty
                        if (cbLoginProductList.SelectedItem == null)
                        {
                            MessageBox.Show("Choose a login product");
                        }
                        else
                        {
                            m_strLoginProduct = cbLoginProductList.SelectedItem.ToString();
                            doLogin(true, m_strLoginProduct);
                        }
                        break;

                    case "Password updating by action form": // Password updating by action form
                        passwordUpdatingByActionForm();
                        break;

                    case "Password updating by action": // Password updating by action
                        passwordUpdatingByAction();
                        break;

                    case "Token suppression": // Token suppression
                        SupToken();
                        break;

                    case "Workgroup list": // Workgroup list
                        getWorkgroups();
                        break;

                    case "User list": // User list
                        getUserList();
                        break;

                    case "Project list": // Project list
                        getProjectList();
                        break;

                    case "Work list": // Work list
                        getWorkList();
                        break;

                    case "TranscoTable list": // TransatcoTable list
                        getTranscoTableList();
                        break;

                    case "Profile list": // Profile list
                        getProfileList();
                        break;

                    case "Format list": // Format list
                        getFormatList();
                        break;

                    case "Family list": // Family list
                        getFamilyList();
                        break;

                    case "Product list": // Product list
                        getProductList();
                        break;

                    case "Function rights":// Function rights                       
                        getFunctionRights();
                        break;

                    case "Password infos":// Password infos
                        getPwdInfos();
                        break;

                    // The license product is sent as the raw item text, for example "FORMATS",
                    // with no mapping through Tools.
                    case "License details":// License details
                                           // first check if some products lists are empty
                        if (cbLicenseProductList.SelectedItem == null)
                        {
                            MessageBox.Show("Choose a license product");
                        }
                        else
                        {
                            m_strLicenseProduct = cbLicenseProductList.SelectedItem.ToString();
                            getLicenseDetails(m_strLicenseProduct);
                        }
                        break;

                    case "License list": // License list                      
                        getLicenseList();
                        break;

                    case "License create form":// License create form                       
                        getLicenseCreateForm();
                        break;

                    // Only the database product is checked here; an unpicked owner is resolved
                    // inside getConnectionString and falls back to DBO.
                    case "Connection string": // Connection string
                                              // first check if some products lists are empty
                        if (cbDbProductList.SelectedItem == null)
                        {
                            MessageBox.Show("Choose a database product");
                        }
                        else
                        {
                            m_strDbProduct = cbDbProductList.SelectedItem.ToString();
                            getConnectionString(true, m_strDbProduct);
                        }
                        break;

                    case "Conversion": // Conversion
                        getConversion();
                        break;
                }

            }
        }

        /// <summary>
        /// Display the returned object in the text box for the user to read
        /// </summary>
        /// <param name="p_oRet"></param>
        private void displayReturn(object p_oRet)
        {
            // Callers passing a value typed as Exception bind to the more specific overload below,
            // so this one receives only replies. JsonFormatter expects the compact single-line
            // output of JavaScriptSerializer.
            try
            {
                // Serialize object
                string ret = m_oJsonSerializer.Serialize(p_oRet);

                // Format the result
                resultDisplayTxtBox.Text = JsonFormatter.TextFormatter(ret);

                // "Refresh" make the conversion apply the display
                resultDisplayTxtBox.Refresh();
            }


            catch (Exception e)
            {
                // A failed serialization only writes to the console, and the text box keeps
                // whatever it showed before.
                Console.Write(e.Message);
            }
        }

        /// <summary>
        /// Display an exception in the text box for the user to read
        /// </summary>
        /// <param name="p_oRet"></param>
        private void displayReturn(Exception p_oRet)
        {
            // Show exception
            resultDisplayTxtBox.Text = p_oRet.Message;

            // "Refresh" make the conversion apply the display
            resultDisplayTxtBox.Refresh();
        }

        /// <summary>
        /// Kept because the designer file subscribes this handler to Load; removing it breaks that
        /// subscription.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {

        }
        #endregion

        #region actions available


        #region Conversion

        /// <summary>
        /// Get the conversion information
        /// </summary>
        private void getConversion()
        {
            try
            {
                resultDisplayTxtBox.Text = "under construction";
                resultDisplayTxtBox.Refresh();
            }
            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region Password updating

        /// <summary>
        /// Open and let (a Sage logged user) change his(her) password
        /// </summary>
        private void passwordUpdatingByActionForm()
        {
            try
            {
                m_oSageFcsClient.PasswordUpdatingByActionForm();
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        /// <summary>
        /// Change user password
        /// </summary>
        private void passwordUpdatingByAction()
        {
            try
            {
                PasswordReqByAction eReq = new PasswordReqByAction();
                // the password needs to be valid (uppercase, lowercase, number, special character, etc.)
                eReq.old_password = "RALDEVIO";
                eReq.new_password = "RALDEVIO12345";

                // Nothing is displayed on success; the text box changes only when an exception is
                // thrown.
                m_oSageFcsClient.PasswordUpdatingByAction(eReq);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region Connection
        /// <summary>
        /// Connect the user via a Sage login window
        /// </summary>
        /// <param name="p_bDisplay">True : if you want to display the results</param>
        public void doLoginForm(bool p_bDisplay, string p_strProd)
        {

            // Logout
            SupToken();

            // SupToken already ran outside this try, so a failed login leaves the client with no
            // token, not the previous one.
            try
            {
                // Login
                m_oSageFcsClient.DoLoginForm(m_oTools.getLoginProductID(p_strProd), "2019", "DLL Sage.fcs.client", Sage.fcs.client.LanguageID.LANGUAGE_ID_ENGLISH);

                // With p_bDisplay false the login still happens, but the text box keeps the empty
                // LoginRep written by SupToken.
                if (p_bDisplay == true)
                {
                    displayReturn(m_oSageFcsClient.Token);
                }

            }

            catch (Exception e)
            {
                // Show exception
                displayReturn(e);
            }
        }

        /// <summary>
        /// Connect the user via his(her) credentials
        /// </summary>
        public void doLogin(bool p_bDisplay, string p_strProd)
        {
            // Logout
            SupToken();

            // As in doLoginForm, the old token is already gone when this login starts, even if it
            // fails.
            try
            {
                // Login
                LoginReq eReq = new LoginReq();
                eReq.mode = Sage.fcs.client.LoginMode.LOGIN_MODE_AUTO;
                eReq.workgroup = "UNICODE";
                eReq.user = "RALDEVIO";
                eReq.password = "RALDEVIO";
                // The message box is modal, so DoLogin does not run until the user closes it.
                MessageBox.Show(this, "Login with : " + eReq.workgroup + " / " + eReq.user, "Login", MessageBoxButtons.OK, MessageBoxIcon.Information);

                m_oSageFcsClient.DoLogin(eReq);

                if (p_bDisplay == true)
                {
                    // The token is read only after DoLogin returns without throwing.
                    displayReturn(m_oSageFcsClient.Token);
                }
            }

            catch (Exception e)
            {
                // Show exception
                displayReturn(e);
            }
        }

        /// <summary>
        /// Logout (and suppress token)
        /// </summary>
        private void SupToken()
        {
            // if token is null then don't do logout
            if (m_oSageFcsClient.Token != null)
                m_oSageFcsClient.Token = null;
            // The empty reply replaces any token shown earlier, whether or not a token existed
            // before this call.
            Public.LoginRep rep = new Public.LoginRep();
            displayReturn(rep);
        }
        #endregion

        #region Workgroup management



        /// <summary>
        /// Get the workgroups list
        /// </summary>
        public void getWorkgroups()
        {
            try
            {
                // The direct cast throws InvalidCastException if the client returns another type;
                // the catch then shows that message instead of the reply. The other list methods
                // follow the same pattern.
                var ret = (Public.WorkgroupListRep)m_oSageFcsClient.WorkgroupList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region User management
        /// <summary>
        /// Get the user list
        /// </summary>
        public void getUserList()
        {
            try
            {
                UserListReq eReq = new UserListReq();
                eReq.bGetProfileList = true;
                eReq.bGetSiteList = true;

                // The request object differs from the parameterless list calls only by these two
                // flags.
                var ret = (Public.UserListRep)m_oSageFcsClient.UserList(eReq);
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        #endregion

        #region Project management
        /// <summary>
        /// Get the project list
        /// </summary>
        public void getProjectList()
        {
            try
            {
                ProjectListReq eReq = new ProjectListReq();
                // Specify a product to reduce return
                eReq.product = "DTS";

                // The reply is limited to the product set on the request.
                var ret = (Public.ProjectListRep)m_oSageFcsClient.ProjectList(eReq);
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region Work management
        /// <summary>
        /// Get the work list
        /// </summary>
        public void getWorkList()
        {
            try
            {
                WorkListReq eReq = new WorkListReq();
                eReq.product = "DTS";
                eReq.project = "SCTDOM";

                // Both product and project are fixed, so the reply always covers the same single
                // project.
                var ret = (Public.WorkListRep)m_oSageFcsClient.WorkList(eReq);
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region TransCotable management
        /// <summary>
        /// Get the transcotable list
        /// </summary>
        public void getTranscoTableList()
        {
            try
            {
                var ret = (Public.TranscoTableListRep)m_oSageFcsClient.TranscoTableList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region Profile management
        /// <summary>
        /// Get the profile list
        /// </summary>
        public void getProfileList()
        {
            try
            {
                var ret = (Public.ProfileListRep)m_oSageFcsClient.ProfileList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region Apifmt management
        /// <summary>
        /// Get the format list
        /// </summary>
        public void getFormatList()
        {
            try
            {
                var ret = (Public.ApifmtFormatListRep)m_oSageFcsClient.FormatList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        /// <summary>
        /// Get the family list
        /// </summary>
        public void getFamilyList()
        {
            try
            {
                var ret = (Public.ApifmtFamilyListRep)m_oSageFcsClient.FamilyList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        /// <summary>
        /// Get the product list
        /// </summary>
        public void getProductList()
        {
            try
            {
                var ret = (Public.ApifmtProductListRep)m_oSageFcsClient.ProductList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        #endregion

        #region Function rights
        /// <summary>
        /// Get function rights
        /// </summary>
        public void getFunctionRights()
        {
            try
            {
                FunctionRightsReq eFRReq = new FunctionRightsReq();
                // A one-element array, so the reply covers this single function only.
                eFRReq.functions = new string[1] { "601" };

                Public.FunctionRightsRep eFRRep = (Public.FunctionRightsRep)m_oSageFcsClient.FunctionRights(eFRReq);

                displayReturn(eFRRep);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region Password infos
        /// <summary>
        /// Get password infos
        /// </summary>
        public void getPwdInfos()
        {
            try
            {
                var ret = (Public.PwdInfosRep)m_oSageFcsClient.PwdInfos();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        #region License management
        /// <summary>
        /// Get the license list
        /// </summary>
        public void getLicenseList()
        {
            try
            {
                var ret = (Public.LicenseListRep)m_oSageFcsClient.LicenseList();
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        /// <summary>
        /// Get the license details
        /// </summary>
        public void getLicenseDetails(string p_strProd)
        {
            try
            {
                LicenseDetailsReq eReq = new LicenseDetailsReq();
                // Receives the combo text unchanged from button1_Click.
                eReq.product = p_strProd;

                var ret = (Public.LicenseDetailsRep)m_oSageFcsClient.LicenseDetails(eReq);
                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        /// <summary>
        /// Get the license create form
        /// </summary>
        public void getLicenseCreateForm()
        {
            try
            {
                // No reply is displayed on success, only exceptions.
                m_oSageFcsClient.LicenseCreateForm();
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }

        #endregion

        #region Connectionstring management
        /// <summary>
        /// Get the connecion string
        /// </summary>
        public void getConnectionString(bool p_bDisplay, string p_strProd)
        {
            try
            {
                // DBO is the default: when nothing is picked, SelectedItem?. yields null, which
                // matches none of the three strings below, so eDro stays DBO.
                DatabaseOwner eDro = DatabaseOwner.DATABASE_OWNER_DBO;

                // Get the database owner user (DBO, DBA or USERS)
                if (cbDatabaseOwner.SelectedItem?.ToString() == "DBO")
                {
                    eDro = DatabaseOwner.DATABASE_OWNER_DBO;
                }
                // The three tests are independent, but the strings differ, so at most one of them
                // assigns.
                if (cbDatabaseOwner.SelectedItem?.ToString() == "DBA")
                {
                    eDro = DatabaseOwner.DATABASE_OWNER_DBA;
                }
                if (cbDatabaseOwner.SelectedItem?.ToString() == "USERS")
                {
                    eDro = DatabaseOwner.DATABASE_OWNER_USERS;
                }

                // Specify the database owner in the ConnectionString request
                ConnectionStringReqPub eCSrpub = new ConnectionStringReqPub();

                // The product text is mapped to an ID here, unlike License details, which sends
                // the text itself.
                eCSrpub.product = m_oTools.getDbProductID(p_strProd);
                eCSrpub.type = eDro;

                var ret = (Public.ConnectionStringRep)m_oSageFcsClient.ConnectionString(eCSrpub);

                displayReturn(ret);
            }

            catch (Exception e)
            {
                displayReturn(e);
            }
        }
        #endregion

        /// <summary>
        /// Method called right after the action is changed in the action drop down menu
        /// Assure that the component in the form are compatible with the selected action
        /// </summary>
        private void comboActionList_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Only Connection string and License details enable extra combos; the login product
            // combo stays enabled for every action.
            if (cbActionList.SelectedItem.ToString() == "Connection string")
            {
                cbDatabaseOwner.Enabled = true;
                cbDbProductList.Enabled = true;
                cbLicenseProductList.Enabled = false;
            }
            else if (cbActionList.SelectedItem.ToString().StartsWith("License details"))
            {
                // Switching to License details disables the database combos without clearing them;
                // their earlier picks are reused when Connection string is chosen again.
                cbDatabaseOwner.Enabled = false;
                cbDbProductList.Enabled = false;
                cbLicenseProductList.Enabled = true;
            }
            else
            {
                // Disabling does not clear a previous pick in any of the three combos.
                cbDatabaseOwner.Enabled = false;
                cbDbProductList.Enabled = false;
                cbLicenseProductList.Enabled = false;
            }
        }

        #endregion

        #endregion
    }
}

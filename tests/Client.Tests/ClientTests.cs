using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Sage.fcs.client;
using Xunit;

namespace Client.Tests
{
    /// <summary>
    /// One test per job of the tester (Form1) and of the library's caller ZALDALIN, driving SageFcsClient as they do:
    /// the fixed sign-in UNICODE / RALDEVIO / RALDEVIO, then the call and its reply; and the apifmt console's class.
    /// </summary>
    public class ClientTests : IClassFixture<ClientHost>
    {
        private readonly ClientHost m_oHost;

        public ClientTests(ClientHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        private static SageFcsClient m_SignedIn()
        {
            SageFcsClient l_oClient = new SageFcsClient();
            LoginReq l_oReq = new LoginReq();
            l_oReq.mode = LoginMode.LOGIN_MODE_AUTO;
            l_oReq.workgroup = "UNICODE";
            l_oReq.user = "RALDEVIO";
            l_oReq.password = "RALDEVIO";
            l_oClient.DoLogin(l_oReq);
            return l_oClient;
        }

        #region Sign-in
        [Fact]
        public void LoginForm_GivesToken()
        {
            ISageFcsClient l_oClient = new SageFcsClient();
            ClientHost.Ui(() =>
            {
                ClientHost.AnswerDialog("LoginForm", "txtWorkgroup", "UNICODE", "txtUser", "RALDEVIO", "txtPassword", "RALDEVIO");
                l_oClient.DoLoginForm(new Tools().getLoginProductID("XCS"), "2019", "DLL Sage.fcs.client", LanguageID.LANGUAGE_ID_ENGLISH);
            });
            Assert.Equal("RALDEVIO", l_oClient.Token.username);
            Assert.False(String.IsNullOrEmpty(l_oClient.Token.authorization));
        }

        [Fact]
        public void Login_GivesToken()
        {
            SageFcsClient l_oClient = m_SignedIn();
            Assert.Equal("UNICODE", l_oClient.Token.workgroup);
            Assert.Equal("Tester", l_oClient.Token.description);
            Assert.False(String.IsNullOrEmpty(l_oClient.Token.authorization));
        }

        [Fact]
        public void TokenSuppression_SignsOut()
        {
            SageFcsClient l_oClient = m_SignedIn();
            l_oClient.Token = null;
            Assert.ThrowsAny<Exception>(() => l_oClient.WorkgroupList());
        }

        [Fact]
        public void PasswordUpdatingByAction_ChangesPassword()
        {
            SageFcsClient l_oClient = m_SignedIn();
            PasswordReqByAction l_oReq = new PasswordReqByAction();
            l_oReq.old_password = "RALDEVIO";
            l_oReq.new_password = "RALDEVIO12345";
            l_oClient.PasswordUpdatingByAction(l_oReq);
            try
            {
                LoginReq l_oLogin = new LoginReq();
                l_oLogin.workgroup = "UNICODE";
                l_oLogin.user = "RALDEVIO";
                l_oLogin.password = "RALDEVIO12345";
                new SageFcsClient().DoLogin(l_oLogin);
            }
            finally
            {
                l_oReq.old_password = "RALDEVIO12345";
                l_oReq.new_password = "RALDEVIO";
                l_oClient.PasswordUpdatingByAction(l_oReq);
            }
        }

        [Fact]
        public void PasswordUpdatingByActionForm_ChangesPassword()
        {
            SageFcsClient l_oClient = m_SignedIn();
            ClientHost.Ui(() =>
            {
                ClientHost.AnswerDialog("PasswordForm", "txtOldPassword", "RALDEVIO", "txtNewPassword", "RALDEVIO-FORM1");
                l_oClient.PasswordUpdatingByActionForm();
            });
            PasswordReqByAction l_oReq = new PasswordReqByAction();
            l_oReq.old_password = "RALDEVIO-FORM1";
            l_oReq.new_password = "RALDEVIO";
            l_oClient.PasswordUpdatingByAction(l_oReq);
        }

        [Fact]
        public void DoLoginService_GenerateToken_GivesUserToken()
        {
            SageFcsClient l_oClient = new SageFcsClient();
            DoLoginServiceReq l_oLogin = new DoLoginServiceReq();
            l_oLogin.servicename = ServiceName.Secure;
            l_oLogin.workgroup = "UNICODE";
            l_oClient.DoLoginService(l_oLogin);
            GenerateTokenReq l_oReq = new GenerateTokenReq();
            l_oReq.username = "RALDEVIO";
            Sage.fcs.client.Public.GenerateTokenRep l_oRep = (Sage.fcs.client.Public.GenerateTokenRep)l_oClient.GenerateToken(l_oReq);
            Assert.False(String.IsNullOrEmpty(l_oRep.usertoken.SageAuth));

            // the token opens a session of RALDEVIO
            SageFcsClient l_oUser = new SageFcsClient();
            l_oUser.Token = new Sage.fcs.client.Public.LoginRep { username = "RALDEVIO", workgroup = "UNICODE", authorization = l_oRep.usertoken.SageAuth };
            Assert.NotNull(l_oUser.PwdInfos());
        }
        #endregion

        #region Rights
        [Fact]
        public void WorkgroupList_HasTheWorkgroups()
        {
            var l_oRep = (Sage.fcs.client.Public.WorkgroupListRep)m_SignedIn().WorkgroupList();
            Assert.Contains("UNICODE", l_oRep.workgroups);
            Assert.Contains("WG1", l_oRep.workgroups);
        }

        [Fact]
        public void UserList_WithProfilesAndSites()
        {
            UserListReq l_oReq = new UserListReq();
            l_oReq.bGetProfileList = true;
            l_oReq.bGetSiteList = true;
            var l_oRep = (Sage.fcs.client.Public.UserListRep)m_SignedIn().UserList(l_oReq);
            var l_oAlice = l_oRep.users.Single(u => u.code == "ALICE");
            Assert.Equal(new[] { "USERS" }, l_oAlice.profiles);
            Assert.Equal(new[] { "PARIS" }, l_oAlice.sites);
            Assert.Contains(l_oRep.users, u => u.code == "RALDEVIO");
        }

        [Fact]
        public void ProfileList_HasTheProfiles()
        {
            var l_oRep = (Sage.fcs.client.Public.ProfileListRep)m_SignedIn().ProfileList();
            Assert.Equal(new[] { "ADMIN", "USERS" }, l_oRep.profiles.Select(p => p.code).OrderBy(c => c));
        }

        [Fact]
        public void FunctionRights_601Allowed()
        {
            FunctionRightsReq l_oReq = new FunctionRightsReq();
            l_oReq.functions = new string[1] { "601" };
            var l_oRep = (Sage.fcs.client.Public.FunctionRightsRep)m_SignedIn().FunctionRights(l_oReq);
            Assert.Equal(601, l_oRep.functions.Single().function);
            Assert.True(l_oRep.functions.Single().allowed);
        }

        [Fact]
        public void PwdInfos_GivesThePolicy()
        {
            var l_oRep = (Sage.fcs.client.Public.PwdInfosRep)m_SignedIn().PwdInfos();
            Assert.True(l_oRep.foureyesconception);
            Assert.True(l_oRep.foureyescorrespondances);
        }
        #endregion

        #region Licences
        [Fact]
        public void LicenseList_HasTheLicences()
        {
            var l_oRep = (Sage.fcs.client.Public.LicenseListRep)m_SignedIn().LicenseList();
            Assert.Contains(l_oRep.licenses, l => l.product == "FORMATS" && l.licence == "FORMATS-0001-TEST");
        }

        [Fact]
        public void LicenseDetails_OfFormats()
        {
            LicenseDetailsReq l_oReq = new LicenseDetailsReq();
            l_oReq.product = "FORMATS";
            var l_oRep = (Sage.fcs.client.Public.LicenseDetailsRep)m_SignedIn().LicenseDetails(l_oReq);
            Assert.Equal("TEST CLIENT", l_oRep.license.client);
            Assert.Equal("FORMATS-0001-TEST", l_oRep.license.licence);
        }

        [Fact]
        public void LicenseCreateForm_StoresTheLicence()
        {
            SageFcsClient l_oClient = m_SignedIn();
            ClientHost.Ui(() =>
            {
                ClientHost.AnswerDialog("LicenseCreateForm", "txtProduct", "SXA", "txtClient", "FORM CLIENT", "txtLicence", "SXA-0001-FORM");
                l_oClient.LicenseCreateForm();
            });
            Assert.Equal("FORM CLIENT\tSXA-0001-FORM", m_oHost.Sql("SELECT CLIENT, LICENCE FROM UM_LICENCE WHERE PRODUCT = 'SXA'").Trim());
        }
        #endregion

        #region Connection string
        [Theory]
        [InlineData("DBO", "fcs_dbo")]
        [InlineData("DBA", "fcs_dba")]
        [InlineData("USERS", "fcs_usr")]
        public void ConnectionString_OfTheOwner(string p_strOwner, string p_strUser)
        {
            ConnectionStringReqPub l_oReq = new ConnectionStringReqPub();
            l_oReq.product = new Tools().getDbProductID("U2");
            l_oReq.type = p_strOwner == "DBA" ? DatabaseOwner.DATABASE_OWNER_DBA : p_strOwner == "USERS" ? DatabaseOwner.DATABASE_OWNER_USERS : DatabaseOwner.DATABASE_OWNER_DBO;
            var l_oRep = (Sage.fcs.client.Public.ConnectionStringRep)m_SignedIn().ConnectionString(l_oReq);
            Assert.Contains("Uid=" + p_strUser + ";", l_oRep.sConnectionString);
            Assert.StartsWith("Driver={MariaDB Unicode}", l_oRep.sConnectionString);
        }
        #endregion

        #region Transco
        [Fact]
        public void TranscoTableList_HasTheTable()
        {
            var l_oRep = (Sage.fcs.client.Public.TranscoTableListRep)m_SignedIn().TranscoTableList();
            var l_oTable = l_oRep.tables.Single(t => t.name == "CURRENCY");
            Assert.Equal(1, l_oTable.input);
            Assert.Equal(1, l_oTable.output);
        }
        #endregion

        #region Apifmt
        [Fact]
        public void ProductList_HasDts()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            var l_oRep = (Sage.fcs.client.Public.ApifmtProductListRep)m_SignedIn().ProductList();
            var l_oProduct = l_oRep.products.Single(p => p.code == "DTS");
            Assert.Equal(m_oHost.Sql("SELECT COUNT(*) FROM FMTPROJECT P, FMTPRODUCT D WHERE P.PRODUCTID = D.ID AND D.NAME = 'DTS'").Trim(), l_oProduct.nbrproject.ToString());
        }

        [Fact]
        public void FamilyList_HasTheFamily()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            var l_oRep = (Sage.fcs.client.Public.ApifmtFamilyListRep)m_SignedIn().FamilyList();
            Assert.Contains(l_oRep.families, f => f.id == 1 && f.code == "SCT");
        }

        [Fact]
        public void FormatList_HasTheFormat()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            var l_oRep = (Sage.fcs.client.Public.ApifmtFormatListRep)m_SignedIn().FormatList();
            Assert.Contains(l_oRep.formats, f => f.id == 1 && f.code == "PAIN001");
        }

        [Fact]
        public void ProjectList_OfDts()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            ProjectListReq l_oReq = new ProjectListReq();
            l_oReq.product = "DTS";
            var l_oRep = (Sage.fcs.client.Public.ProjectListRep)m_SignedIn().ProjectList(l_oReq);
            var l_oProject = l_oRep.projects.Single(p => p.code == "SCTDOM");
            Assert.Equal("SCT", l_oProject.family.code);
            Assert.Equal(1, l_oProject.nbrwork);
        }

        [Fact]
        public void WorkList_OfSctdom()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            WorkListReq l_oReq = new WorkListReq();
            l_oReq.product = "DTS";
            l_oReq.project = "SCTDOM";
            var l_oRep = (Sage.fcs.client.Public.WorkListRep)m_SignedIn().WorkList(l_oReq);
            var l_oWork = l_oRep.works.Single();
            Assert.Equal("SCT_VISU", l_oWork.code);
            Assert.Equal("-view", l_oWork.tasks.Single().param);
        }

        [Fact]
        public void ApifmtConsole_BehindItsCheck_WritesEachModesOutputs()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            string l_strDir = Directory.CreateDirectory(Path.Combine(m_oHost.Run, "apifmt")).FullName + "/";
            File.WriteAllText(l_strDir + "in.txt", "0001 ACME 1200.00 EUR\r\n");

            // Program.Main once its signature check has passed, with its defaults (/NOW:N, /LAN:1036)
            Sage.fcs.apifmt.SageFcsApifmt l_oApifmt = new Sage.fcs.apifmt.SageFcsApifmt();
            l_oApifmt.DoLogin("WG1", "XRT", Convert.ToBase64String(Encoding.UTF8.GetBytes("xrt-pwd")), "B64");
            Action<string, string, string, string, string> l_oRun = (p_strProject, p_strWork, p_strQue, p_strBnk, p_strOut) => l_oApifmt.Execute(
                "DTS", p_strProject, p_strWork, "N", "", "", l_strDir + "in.txt", "", "", "", "", "", p_strQue, p_strBnk, "", "", "1036",
                "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", l_strDir + p_strOut);

            l_oRun("SCTDOM", "SCT_VISU", "", "", "view.pdf");
            Assert.StartsWith("%PDF-", File.ReadAllText(l_strDir + "view.pdf"));
            l_oRun("BANK", "XML_TO_SCT", "", "", "conv.xml");
            Assert.Equal("0001 ACME 1200.00 EUR\r\n", File.ReadAllText(l_strDir + "conv.in.out"));
            Assert.True(File.Exists(l_strDir + "conv.xml.ERR"));
            l_oRun("BANK", "Prepa", "", "", "prepa.zip");
            using (ZipArchive l_oZip = new ZipArchive(File.OpenRead(l_strDir + "prepa.zip")))
            {
                Assert.Equal(new[] { "", ".BP", ".CP", ".ERR" }, l_oZip.Entries.Select(e => e.Name.Substring(36)).OrderBy(n => n));
            }
            l_oRun("BANK", "BFI_MQ", "QUEUE1", "BANK1", "bfi.txt");
            Assert.Equal("0001 ACME 1200.00 EUR\r\n", File.ReadAllText(l_strDir + "bfi.txt"));
        }
        #endregion

        #region Servers of one run folder
        /// <summary>
        /// The three servers started in one run folder, as scripts/tester starts them, keep each other's data links
        /// and registry: SCAS signs in to WG2, SCPS gives the version of its assembly under its INSTALLPATH, DTS
        /// answers a payment call.
        /// </summary>
        [Fact]
        public void ServersOfOneRunFolder_AnswerTogether()
        {
            Assert.True(m_oHost.HasDts, "the DTS server (scripts/dts, TorsaTo.Service build) is missing");
            TestHttp.Login(m_oHost.ScasUrl + "/Auth", "WG2", "XRT", "xrt-pwd");
            Assert.False(String.IsNullOrEmpty((string)TestHttp.Send("POST", m_oHost.ScpsUrl + "/SCPSHome/productversions", "{}", "application/json").Json["xcs"]));
            Assert.Equal(0, TestHttp.Error(TestHttp.Post(m_oHost.DtsUrl + "/DTSPAY/payjoblist", new { }, TestHttp.Login(m_oHost.ScasUrl + "/Auth", "WG1", "XRT", "xrt-pwd"))));
        }
        #endregion

        #region Tester screen
        private static T m_Field<T>(Form1 p_oForm, string p_strName)
        {
            return (T)typeof(Form1).GetField(p_strName, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(p_oForm);
        }

        [Fact]
        public void Conversion_IsUnderConstruction()
        {
            string l_strText = null;
            ClientHost.Ui(() =>
            {
                using (Form1 l_oForm = new Form1())
                {
                    l_oForm.Show();
                    m_Field<ComboBox>(l_oForm, "cbActionList").SelectedItem = "Conversion";
                    l_oForm.button1_Click(null, EventArgs.Empty);
                    l_strText = m_Field<RichTextBox>(l_oForm, "resultDisplayTxtBox").Text;
                }
            });
            Assert.Equal("under construction", l_strText);
        }

        [Fact]
        public void ActionCombos_EnableWithTheAction()
        {
            bool[] l_abyConnection = null, l_abyLicense = null, l_abyOther = null;
            ClientHost.Ui(() =>
            {
                using (Form1 l_oForm = new Form1())
                {
                    l_oForm.Show();
                    ComboBox l_oAction = m_Field<ComboBox>(l_oForm, "cbActionList");
                    Func<bool[]> l_oStates = () => new[] { m_Field<ComboBox>(l_oForm, "cbDatabaseOwner").Enabled, m_Field<ComboBox>(l_oForm, "cbDbProductList").Enabled, m_Field<ComboBox>(l_oForm, "cbLicenseProductList").Enabled };
                    l_oAction.SelectedItem = "Connection string";
                    l_abyConnection = l_oStates();
                    l_oAction.SelectedItem = "License details";
                    l_abyLicense = l_oStates();
                    l_oAction.SelectedItem = "User list";
                    l_abyOther = l_oStates();
                }
            });
            Assert.Equal(new[] { true, true, false }, l_abyConnection);
            Assert.Equal(new[] { false, false, true }, l_abyLicense);
            Assert.Equal(new[] { false, false, false }, l_abyOther);
        }
        #endregion
    }
}

namespace Sage.fcs.client
{
    /// <summary>
    /// Client of the SCAS (sign-in), SCPS (administration) and DTS (formats) servers. The list
    /// calls return their Public reply as object; a refused call (403) or a reply with an error
    /// throws.
    /// </summary>
    public interface ISageFcsClient
    {
        #region Session
        /// <summary>
        /// Session of the signed-in user; null when nobody is signed in.
        /// </summary>
        Public.LoginRep Token { get; set; }

        void DoLoginForm(string p_strLoginProductID, string p_strVersion, string p_strAppName, LanguageID p_eLanguage);

        void DoLogin(LoginReq p_oReq);

        void DoLoginService(DoLoginServiceReq p_oReq);

        object GenerateToken(GenerateTokenReq p_oReq);

        void PasswordUpdatingByActionForm();

        void PasswordUpdatingByAction(PasswordReqByAction p_oReq);
        #endregion

        #region Rights
        object WorkgroupList();

        object UserList(UserListReq p_oReq);

        object ProfileList();

        object FunctionRights(FunctionRightsReq p_oReq);

        object PwdInfos();
        #endregion

        #region Licences
        object LicenseList();

        object LicenseDetails(LicenseDetailsReq p_oReq);

        object LicenseCreateForm();
        #endregion

        #region Apifmt
        object ProductList();

        object FamilyList();

        object FormatList();

        object ProjectList(ProjectListReq p_oReq);

        object WorkList(WorkListReq p_oReq);
        #endregion

        #region Transco
        object TranscoTableList();
        #endregion

        #region Connection string
        object ConnectionString(ConnectionStringReqPub p_oReq);
        #endregion
    }
}

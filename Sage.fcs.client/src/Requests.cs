using System.Collections.Generic;

namespace Sage.fcs.client
{
    #region Sign-in
    /// <summary>
    /// Sign-in of a user; the password is given in clear and sent Base64-encoded.
    /// </summary>
    public class LoginReq
    {
        public LoginMode mode = LoginMode.LOGIN_MODE_AUTO;
        public string workgroup = null;
        public string user = null;
        public string password = null;
    }

    /// <summary>
    /// Sign-in of a service account (SRVC_&lt;servicename&gt;) of a workgroup with the certificate of
    /// Sage.fcs.client.dll.config.
    /// </summary>
    public class DoLoginServiceReq
    {
        public ServiceName servicename;
        public string workgroup = null;
    }

    /// <summary>
    /// Token of a user, asked by a signed-in service account.
    /// </summary>
    public class GenerateTokenReq
    {
        public string username = null;
    }

    /// <summary>
    /// Password change of the signed-in user; both passwords are given in clear.
    /// </summary>
    public class PasswordReqByAction
    {
        public string old_password = null;
        public string new_password = null;
    }
    #endregion

    #region Rights
    public class UserListReq
    {
        public bool bGetProfileList = false;
        public bool bGetSiteList = false;
    }

    public class FunctionRightsReq
    {
        public string[] functions = null;
    }
    #endregion

    #region Licences
    public class LicenseDetailsReq
    {
        public string product = null;
    }
    #endregion

    #region Apifmt
    public class ProjectListReq
    {
        public string product = null;
    }

    public class WorkListReq
    {
        public string product = null;
        public string project = null;
    }
    #endregion

    #region Connection string
    /// <summary>
    /// Connection string of a product's database (product from Tools.getDbProductID) for one owner.
    /// </summary>
    public class ConnectionStringReqPub
    {
        public string product = null;
        public DatabaseOwner type = DatabaseOwner.DATABASE_OWNER_DBO;
    }
    #endregion
}

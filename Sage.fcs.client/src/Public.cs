using System.Collections.Generic;

namespace Sage.fcs.client.Public
{
    #region Common
    /// <summary>
    /// Error of a reply: number 0 when the call succeeded.
    /// </summary>
    public class Erreur
    {
        public int number = 0;
        public string description = "";
    }
    #endregion

    #region Sign-in
    /// <summary>
    /// The session of the signed-in user: username, workgroup and authorization are sent back as
    /// the headers SageUser, SageWkGrp and SageAuth.
    /// </summary>
    public class LoginRep
    {
        public Erreur error = null;
        public string username = null;
        public string workgroup = null;
        public string description = null;
        public string twofactorauth = null;
        public string authorization = null;
    }

    /// <summary>
    /// The headers that carry a user's token.
    /// </summary>
    public class UserToken
    {
        public string SageAuth = null;
        public string SageUsr = null;
        public string SageWkGrp = null;
    }

    public class GenerateTokenRep
    {
        public Erreur error = null;
        public UserToken usertoken = null;
    }
    #endregion

    #region Rights
    public class WorkgroupListRep
    {
        public Erreur error = null;
        public List<string> workgroups = null;
    }

    public class User
    {
        public string code = null;
        public string description = null;
        public string email = null;
        public string active = null;
        public bool isvirtual = false;
        public int securitylevel = 0;
        public int authenticationtype = 0;
        public List<string> profiles = null;
        public List<string> sites = null;
    }

    public class UserListRep
    {
        public Erreur error = null;
        public List<User> users = null;
    }

    public class Profile
    {
        public string code = null;
        public int profiletype = 0;
        public string federationtenant = null;
        public string federationsyncprofile = null;
    }

    public class ProfileListRep
    {
        public Erreur error = null;
        public List<Profile> profiles = null;
    }

    public class FunctionRight
    {
        public int function = 0;
        public bool allowed = false;
    }

    public class FunctionRightsRep
    {
        public Erreur error = null;
        public List<FunctionRight> functions = null;
    }

    public class PwdInfosRep
    {
        public Erreur error = null;
        public bool foureyesconception = false;
        public bool foureyescorrespondances = false;
    }
    #endregion

    #region Licences
    public class License
    {
        public string product = null;
        public string client = null;
        public string licence = null;
    }

    public class LicenseListRep
    {
        public Erreur error = null;
        public List<License> licenses = null;
    }

    public class LicenseDetailsRep
    {
        public Erreur error = null;
        public License license = null;
    }

    public class LicenseCreateRep
    {
        public Erreur error = null;
        public License license = null;
    }
    #endregion

    #region Transco
    public class TranscoTable
    {
        public int id = 0;
        public string name = null;
        public string description = null;
        public int input = 0;
        public int output = 0;
        public string lastactionuser = null;
    }

    public class TranscoTableListRep
    {
        public Erreur error = null;
        public List<TranscoTable> tables = null;
    }
    #endregion

    #region Connection string
    /// <summary>
    /// The connection string, decrypted.
    /// </summary>
    public class ConnectionStringRep
    {
        public Erreur error = null;
        public string sConnectionString = null;
    }
    #endregion
}

// Stand-in for the enumerations of the user-management library (UMAPILib.UmapiEnums).
namespace UMAPILib
{
    /// <summary>
    /// Holds the library's enumerations: callers name them UmapiEnums.X (or import them with using static).
    /// </summary>
    public static class UmapiEnums
    {
        #region Security levels
        /// <summary>
        /// Security level of a user. An administrator is a master: both names give one level.
        /// </summary>
        public enum UmapiSecurityLevelEnum
        {
            Normal = 0,
            umapiSecuritylevelAdministrator = 1,
            E_SecurityMaster = 1
        }
        #endregion

        #region Authentication types
        /// <summary>
        /// How a user proves who he is: the library's own password (internal), the directory (AD) or an OpenID Connect
        /// provider. Stored as its number in UM_USERS.AUTHENTICATION_TYPE.
        /// </summary>
        public enum UmapiUserAuthenticationType
        {
            E_UserAuthenticationInternal = 0,
            atXRTUser = 0,
            atADUser = 1,
            atOIDCUser = 2
        }
        #endregion

        #region Profile / site types
        /// <summary>
        /// Kind of a profile or site: undefined (members set by hand), generic (members of a directory group),
        /// casado (members of an OpenID Connect group), federated (mirror of a profile of a tenant workgroup).
        /// </summary>
        public enum UmapiUserProfileTypeEnum
        {
            undefined = 0,
            generic = 1,
            casado = 2,
            federated = 3
        }
        #endregion

        #region Functions
        /// <summary>
        /// Function (right) numbers, as granted to profiles in UM_PROFILES_FUNCTIONS. The callers cast their own numbers.
        /// </summary>
        public enum UmapiFunctionsEnum
        {
        }
        #endregion

        #region Exception messages
        /// <summary>
        /// Errors of the library. Each one has its own HResult (0x80040000 + value) and its message in the resources
        /// under its name.
        /// </summary>
        public enum ExceptionMessagesEnum
        {
            // wrong user or password
            AuthentificationErrorUMAPIException = 0x0201,
            // password expired or to be changed by rule (SQL Server database)
            AuthentificationErrorUMAPIExceptionNoSQLServer = 0x0202,
            // password expired or to be changed by rule (Oracle database)
            AuthentificationErrorUMAPIExceptionNoSQLOracle = 0x0203,
            // user inactive or past his validity date
            AuthentificationErrorUMAPIExceptionInactiveUser = 0x0204,
            // unknown user
            UnknownUserUMAPIException = 0x0205,
            // unknown web session
            UnknownWebSessionUMAPIException = 0x0206,
            // expired web session
            ExpiredWebSessionUMAPIException = 0x0207,
            // unknown workgroup
            UnknownWorkgroupUMAPIException = 0x0208
        }
        #endregion
    }
}

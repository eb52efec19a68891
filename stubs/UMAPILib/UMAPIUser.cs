// Stand-in for UMAPILib.UMAPIUser, a user of the user-management library: his attributes (row of UM_USERS), his
// password, his web sessions and tokens (rows of UM_WEB_SESSIONS), his profiles and rights, his audit lines, and
// the workgroup (database) he works on.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using static UMAPILib.UmapiEnums;

namespace UMAPILib
{
    public class UMAPIUser : IWorkgroupInfos
    {
        #region Constants
        // web session lifetime (minutes since the last use) when the workgroup's policy gives none
        private const int _DEFAULT_SESSION_TIMEOUT_ = 30;
        private const int _TOKEN_SIZE_ = 32;
        internal const string _USER_COLUMNS_ = "U.USER_CODE, U.DESCRIPTION, U.EMAIL, U.ACTIVE, U.VIRTUAL, U.SECURITY_LEVEL, U.AUTHENTICATION_TYPE, U.AUTHENTICATE_X509, U.VALID_TILL_DATE, U.IS_DEFAULT_PASSWORD, U.LANG, U.TWO_FACTOR_AUTH, U.PASSWORD_SALT, U.PASSWORD_HASH, U.PASSWORD_DATE";
        #endregion

        #region Fields
        public CPassword m_Password = null;
        public string m_TwoFactorAuth = "0";
        public string m_WebSession = "";

        private WorkgroupInfos m_oWkg = null;
        private string m_strCode = null;
        private DateTime m_dtPasswordDate = DateTime.MinValue;
        private UMAPIProfiles m_oProfiles = null;
        private HashSet<int> m_setFunctions = null;
        private SystemAudit m_oSystemAudit = null;
        private StmtAccAudit m_oStmtAccAudit = null;
        private StmtDelAudit m_oStmtDelAudit = null;
        private StmtExpAudit m_oStmtExpAudit = null;
        private StmtGrpAudit m_oStmtGrpAudit = null;
        private StmtImpAudit m_oStmtImpAudit = null;
        private StmtIntraAudit m_oStmtIntraAudit = null;
        private StmtOpeAudit m_oStmtOpeAudit = null;
        private StmtRptAudit m_oStmtRptAudit = null;
        private StmtStatusAudit m_oStmtStatusAudit = null;
        #endregion

        #region Constructor
        public UMAPIUser()
        {
            SecurityLevel = UmapiSecurityLevelEnum.Normal;
            AuthenticationType = UmapiUserAuthenticationType.E_UserAuthenticationInternal;
            Description = "";
            EMail = "";
            Active = "1";
            ValidTillDate = DateTime.MinValue;
            Lang = Schema.TBL_UMAPI_USERS.COL_LANG_VALUES.LANG_UNDEFINED;
        }
        #endregion

        #region Identity and workgroup
        public string Code
        {
            get { return m_strCode; }
            set
            {
                m_strCode = value;
                m_oProfiles = null;
                m_setFunctions = null;
            }
        }

        /// <summary>
        /// Name of the workgroup; setting it is enough to reach the workgroup's database.
        /// </summary>
        public string Workgroup
        {
            get { return m_oWkg == null ? null : m_oWkg.Workgroup; }
            set
            {
                m_oWkg = new WorkgroupInfos(value);
                m_oProfiles = null;
                m_setFunctions = null;
            }
        }

        /// <summary>
        /// Handle of the workgroup's database, for the Open methods of the lists.
        /// </summary>
        public object Database
        {
            get { return WorkgroupInfos; }
        }

        /// <summary>
        /// ODBC connection string of the workgroup's database (data link of product CS, "users").
        /// </summary>
        public string ActiveConnection
        {
            get { return WorkgroupInfos.ConnectionString; }
        }

        /// <summary>
        /// Provider of the workgroup's database: the ODBC driver, its server running in Oracle mode.
        /// </summary>
        public string Provider
        {
            get { return "ODBC " + WorkgroupInfos.ConnectionStringValue("Driver") + " (ORACLE mode)"; }
        }

        public string InitialCatalog
        {
            get { return WorkgroupInfos.ConnectionStringValue("Database"); }
        }

        /// <summary>
        /// The workgroups' databases are MariaDB servers run with sql_mode=ORACLE: they take the Oracle dialect.
        /// </summary>
        public bool IsOracleConnection()
        {
            return true;
        }

        public void CopyWorkgroupInfos(object p_oSource)
        {
            m_oWkg = UMDatabase.InfosOf(p_oSource);
            m_oProfiles = null;
            m_setFunctions = null;
        }

        WorkgroupInfos IWorkgroupInfos.WorkgroupInfos
        {
            get { return WorkgroupInfos; }
        }

        internal WorkgroupInfos WorkgroupInfos
        {
            get { return m_oWkg ?? (m_oWkg = new WorkgroupInfos(null)); }
        }
        #endregion

        #region Attributes
        public UmapiSecurityLevelEnum SecurityLevel { get; set; }
        public UmapiUserAuthenticationType AuthenticationType { get; set; }
        public string Description { get; set; }
        public string EMail { get; set; }
        public string Active { get; set; }
        public bool Virtual { get; set; }
        public bool AuthenticateX509 { get; set; }
        // DateTime.MinValue: no end of validity
        public DateTime ValidTillDate { get; set; }
        public bool IsDefaultPassword { get; set; }
        public string Lang { get; set; }

        public string TwoFactorAuth
        {
            get { return m_TwoFactorAuth; }
            set { m_TwoFactorAuth = value; }
        }

        /// <summary>
        /// The user acting on this one (the administrator who creates it).
        /// </summary>
        public UMAPIUser User { get; set; }

        /// <summary>
        /// Profiles the user belongs to.
        /// </summary>
        public UMAPIProfiles Profiles
        {
            get { return m_oProfiles ?? (m_oProfiles = UMAPIProfiles.OfUser(WorkgroupInfos, Code)); }
        }
        #endregion

        #region Audit
        public SystemAudit SystemAudit { get { return m_oSystemAudit ?? (m_oSystemAudit = new SystemAudit(this)); } }
        public StmtAccAudit StmtAccAudit { get { return m_oStmtAccAudit ?? (m_oStmtAccAudit = new StmtAccAudit(this)); } }
        public StmtDelAudit StmtDelAudit { get { return m_oStmtDelAudit ?? (m_oStmtDelAudit = new StmtDelAudit(this)); } }
        public StmtExpAudit StmtExpAudit { get { return m_oStmtExpAudit ?? (m_oStmtExpAudit = new StmtExpAudit(this)); } }
        public StmtGrpAudit StmtGrpAudit { get { return m_oStmtGrpAudit ?? (m_oStmtGrpAudit = new StmtGrpAudit(this)); } }
        public StmtImpAudit StmtImpAudit { get { return m_oStmtImpAudit ?? (m_oStmtImpAudit = new StmtImpAudit(this)); } }
        public StmtIntraAudit StmtIntraAudit { get { return m_oStmtIntraAudit ?? (m_oStmtIntraAudit = new StmtIntraAudit(this)); } }
        public StmtOpeAudit StmtOpeAudit { get { return m_oStmtOpeAudit ?? (m_oStmtOpeAudit = new StmtOpeAudit(this)); } }
        public StmtRptAudit StmtRptAudit { get { return m_oStmtRptAudit ?? (m_oStmtRptAudit = new StmtRptAudit(this)); } }
        public StmtStatusAudit StmtStatusAudit { get { return m_oStmtStatusAudit ?? (m_oStmtStatusAudit = new StmtStatusAudit(this)); } }
        #endregion

        #region Languages
        /// <summary>
        /// Language of the audit lines: the workgroup's (UM_PASSWORD_POLICY.AUDIT_LANG), English when none.
        /// Needs only the workgroup.
        /// </summary>
        public CultureInfo GetAuditLanguageCulture()
        {
            DataRow l_oPolicy = PasswordPolicyWeb.Read(WorkgroupInfos);
            return m_CultureOf(l_oPolicy == null ? "" : UMDatabase.Str(l_oPolicy, "AUDIT_LANG")) ?? CultureInfo.GetCultureInfo(1033);
        }

        /// <summary>
        /// Language of the user (Lang, the primary language id in hex: "0C" French, "0A" Spanish, "09" English), the
        /// workgroup's when he has none.
        /// </summary>
        public CultureInfo GetUserLanguageCulture()
        {
            return m_CultureOf(Lang) ?? GetAuditLanguageCulture();
        }

        private static CultureInfo m_CultureOf(string p_strLang)
        {
            int l_iLang;
            if (String.IsNullOrWhiteSpace(p_strLang) || !Int32.TryParse(p_strLang.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out l_iLang) || l_iLang == 0)
            {
                return null;
            }
            try
            {
                // primary language + SUBLANG_DEFAULT
                return CultureInfo.GetCultureInfo(l_iLang | 0x0400);
            }
            catch (CultureNotFoundException)
            {
                return null;
            }
        }
        #endregion

        #region Sign in, sessions and tokens
        /// <summary>
        /// Signs the user in with his password and opens a web session for the product and application: its token is
        /// left in m_WebSession. Fails with an UMAPIException: wrong user or password, inactive user, or (internal
        /// users) a password that has expired or must be changed, whose HResult is that of
        /// AuthentificationErrorUMAPIExceptionNoSQLOracle (NoSQLServer on a SQL Server database); the user's
        /// attributes are loaded by then, so that ChangeLoggedUsersPassword can follow.
        /// All callers ask for the web session (p_bWebSession true).
        /// </summary>
        public void LoginWeb(string p_strUser, string p_strPassword, bool p_bWebSession, string p_strProduct, string p_strApplication)
        {
            m_WebSession = "";
            DataRow l_oRow = m_ReadUser(WorkgroupInfos, p_strUser);
            if (l_oRow == null)
            {
                throw new UMAPIException(ExceptionMessagesEnum.AuthentificationErrorUMAPIException, CultureInfo.CurrentUICulture);
            }
            LoadFrom(l_oRow);

            if (m_Password == null || !m_Password.Verify(p_strPassword))
            {
                throw new UMAPIException(ExceptionMessagesEnum.AuthentificationErrorUMAPIException, CultureInfo.CurrentUICulture);
            }
            if (Active != "1" || (ValidTillDate != DateTime.MinValue && ValidTillDate < DateTime.Now))
            {
                throw new UMAPIException(ExceptionMessagesEnum.AuthentificationErrorUMAPIExceptionInactiveUser, CultureInfo.CurrentUICulture);
            }
            if (AuthenticationType == UmapiUserAuthenticationType.E_UserAuthenticationInternal && (IsDefaultPassword || m_PasswordExpired()))
            {
                throw new UMAPIException(IsOracleConnection() ? ExceptionMessagesEnum.AuthentificationErrorUMAPIExceptionNoSQLOracle : ExceptionMessagesEnum.AuthentificationErrorUMAPIExceptionNoSQLServer, CultureInfo.CurrentUICulture);
            }

            m_WebSession = m_OpenSession(Code, p_strProduct, p_strApplication);
        }

        /// <summary>
        /// Checks that the token is a live web session of the user for the product and application, and renews its
        /// time. Fails with an UMAPIException (unknown or expired session) otherwise.
        /// </summary>
        public void VerifyWebSessionConn(string p_strUser, string p_strWorkgroup, string p_strToken, string p_strProduct, string p_strApplication)
        {
            m_UseWorkgroup(p_strWorkgroup);
            m_CheckSession(p_strUser, p_strToken, p_strProduct, p_strApplication);
            m_WebSession = p_strToken;
        }

        /// <summary>
        /// Replaces a live web session of the user by a new one (same product and application) and returns its token.
        /// </summary>
        public string RefreshToken(string p_strUser, string p_strToken, string p_strWorkgroup)
        {
            m_UseWorkgroup(p_strWorkgroup);
            DataRow l_oSession = m_CheckSession(p_strUser, p_strToken, null, null);
            string l_strNewToken = m_OpenSession(UMDatabase.Str(l_oSession, "USER_CODE"), UMDatabase.Str(l_oSession, "PRODUCT"), UMDatabase.Str(l_oSession, "APPLICATION"));
            UMDatabase.Execute(WorkgroupInfos, "DELETE FROM UM_WEB_SESSIONS WHERE TOKEN = ?", p_strToken);
            m_WebSession = l_strNewToken;
            return l_strNewToken;
        }

        /// <summary>
        /// Opens, for another user of the workgroup, a web session like the live one of this user (m_WebSession) and
        /// returns its token.
        /// </summary>
        public string GenerateToken(string p_strUser)
        {
            DataRow l_oSession = m_CheckSession(Code, m_WebSession, null, null);
            DataRow l_oRow = m_ReadUser(WorkgroupInfos, p_strUser);
            if (l_oRow == null)
            {
                throw new UMAPIException(ExceptionMessagesEnum.UnknownUserUMAPIException, CultureInfo.CurrentUICulture);
            }
            DateTime l_dtValidTill = UMDatabase.Date(l_oRow, "VALID_TILL_DATE");
            if (UMDatabase.Str(l_oRow, "ACTIVE") != "1" || (l_dtValidTill != DateTime.MinValue && l_dtValidTill < DateTime.Now))
            {
                throw new UMAPIException(ExceptionMessagesEnum.AuthentificationErrorUMAPIExceptionInactiveUser, CultureInfo.CurrentUICulture);
            }
            return m_OpenSession(UMDatabase.Str(l_oRow, "USER_CODE"), UMDatabase.Str(l_oSession, "PRODUCT"), UMDatabase.Str(l_oSession, "APPLICATION"));
        }

        /// <summary>
        /// Ends the web session of the user (m_WebSession).
        /// </summary>
        public void Logoff()
        {
            if (!String.IsNullOrEmpty(m_WebSession))
            {
                UMDatabase.Execute(WorkgroupInfos, "DELETE FROM UM_WEB_SESSIONS WHERE TOKEN = ?", m_WebSession);
            }
            m_WebSession = "";
        }

        /// <summary>
        /// Changes the password of the user (Code) from p_strOldPassword to p_strNewPassword; the new one is valid
        /// from now on and no longer a default password.
        /// </summary>
        public void ChangeLoggedUsersPassword(string p_strOldPassword, string p_strNewPassword)
        {
            DataRow l_oRow = m_ReadUser(WorkgroupInfos, Code);
            if (l_oRow == null)
            {
                throw new UMAPIException(ExceptionMessagesEnum.UnknownUserUMAPIException, CultureInfo.CurrentUICulture);
            }
            if (!m_PasswordOf(l_oRow).Verify(p_strOldPassword))
            {
                throw new UMAPIException(ExceptionMessagesEnum.AuthentificationErrorUMAPIException, CultureInfo.CurrentUICulture);
            }
            CPassword l_oPassword = new CPassword(p_strNewPassword, true);
            DateTime l_dtNow = DateTime.Now;
            UMDatabase.Execute(WorkgroupInfos,
                "UPDATE UM_USERS SET PASSWORD_SALT = ?, PASSWORD_HASH = ?, PASSWORD_DATE = ?, IS_DEFAULT_PASSWORD = 0 WHERE USER_CODE = ?",
                l_oPassword.Salt, l_oPassword.Hash, l_dtNow, UMDatabase.Str(l_oRow, "USER_CODE"));
            m_Password = l_oPassword;
            m_dtPasswordDate = l_dtNow;
            IsDefaultPassword = false;
        }

        private void m_UseWorkgroup(string p_strWorkgroup)
        {
            if (m_oWkg == null || String.Compare(m_oWkg.Workgroup, p_strWorkgroup, true, CultureInfo.InvariantCulture) != 0)
            {
                Workgroup = p_strWorkgroup;
            }
        }

        /// <summary>
        /// The live session of the token for the user (and product and application when given), its time renewed.
        /// </summary>
        private DataRow m_CheckSession(string p_strUser, string p_strToken, string p_strProduct, string p_strApplication)
        {
            DataTable l_oTable = UMDatabase.Query(WorkgroupInfos,
                "SELECT S.TOKEN, S.USER_CODE, S.PRODUCT, S.APPLICATION, S.LAST_ACCESS_DATE FROM UM_WEB_SESSIONS S, UM_USERS U " +
                "WHERE S.TOKEN = ? AND S.USER_CODE = ? AND U.USER_CODE = S.USER_CODE AND U.ACTIVE = '1'",
                p_strToken ?? "", p_strUser ?? "");
            if (l_oTable.Rows.Count == 0
                || (p_strProduct != null && String.Compare(UMDatabase.Str(l_oTable.Rows[0], "PRODUCT"), p_strProduct, true, CultureInfo.InvariantCulture) != 0)
                || (p_strApplication != null && String.Compare(UMDatabase.Str(l_oTable.Rows[0], "APPLICATION"), p_strApplication, true, CultureInfo.InvariantCulture) != 0))
            {
                throw new UMAPIException(ExceptionMessagesEnum.UnknownWebSessionUMAPIException, CultureInfo.CurrentUICulture);
            }

            DataRow l_oSession = l_oTable.Rows[0];
            DateTime l_dtNow = DateTime.Now;
            if (UMDatabase.Date(l_oSession, "LAST_ACCESS_DATE").AddMinutes(m_SessionTimeout()) < l_dtNow)
            {
                UMDatabase.Execute(WorkgroupInfos, "DELETE FROM UM_WEB_SESSIONS WHERE TOKEN = ?", p_strToken);
                throw new UMAPIException(ExceptionMessagesEnum.ExpiredWebSessionUMAPIException, CultureInfo.CurrentUICulture);
            }
            UMDatabase.Execute(WorkgroupInfos, "UPDATE UM_WEB_SESSIONS SET LAST_ACCESS_DATE = ? WHERE TOKEN = ?", l_dtNow, p_strToken);
            return l_oSession;
        }

        private string m_OpenSession(string p_strUser, string p_strProduct, string p_strApplication)
        {
            byte[] l_aToken = new byte[_TOKEN_SIZE_];
            using (RandomNumberGenerator l_oRng = RandomNumberGenerator.Create())
            {
                l_oRng.GetBytes(l_aToken);
            }
            StringBuilder l_sbToken = new StringBuilder(_TOKEN_SIZE_ * 2);
            foreach (byte l_bByte in l_aToken)
            {
                l_sbToken.Append(l_bByte.ToString("x2"));
            }
            DateTime l_dtNow = DateTime.Now;
            UMDatabase.Execute(WorkgroupInfos,
                "INSERT INTO UM_WEB_SESSIONS (TOKEN, USER_CODE, PRODUCT, APPLICATION, CREATION_DATE, LAST_ACCESS_DATE) VALUES (?, ?, ?, ?, ?, ?)",
                l_sbToken.ToString(), p_strUser, p_strProduct ?? "", p_strApplication ?? "", l_dtNow, l_dtNow);
            return l_sbToken.ToString();
        }

        private int m_SessionTimeout()
        {
            DataRow l_oPolicy = PasswordPolicyWeb.Read(WorkgroupInfos);
            int l_iTimeout = l_oPolicy == null ? 0 : UMDatabase.Int(l_oPolicy, "SESSION_TIMEOUT");
            return l_iTimeout > 0 ? l_iTimeout : _DEFAULT_SESSION_TIMEOUT_;
        }

        private bool m_PasswordExpired()
        {
            DataRow l_oPolicy = PasswordPolicyWeb.Read(WorkgroupInfos);
            int l_iDays = l_oPolicy == null ? 0 : UMDatabase.Int(l_oPolicy, "PWD_VALIDITY_DAYS");
            return l_iDays > 0 && m_dtPasswordDate != DateTime.MinValue && m_dtPasswordDate.AddDays(l_iDays) < DateTime.Now;
        }
        #endregion

        #region Rights
        /// <summary>
        /// True when one of the user's profiles is granted the function (UM_PROFILES_FUNCTIONS).
        /// </summary>
        public bool IsAllowedTo(UmapiFunctionsEnum p_eFunction)
        {
            if (m_setFunctions == null)
            {
                HashSet<int> l_setFunctions = new HashSet<int>();
                DataTable l_oTable = UMDatabase.Query(WorkgroupInfos,
                    "SELECT DISTINCT F.FUNCTION_ID FROM UM_PROFILES_FUNCTIONS F, UM_USER_PROFILES P WHERE P.PROFILE_CODE = F.PROFILE_CODE AND P.USER_CODE = ?",
                    Code ?? "");
                foreach (DataRow l_oRow in l_oTable.Rows)
                {
                    l_setFunctions.Add(UMDatabase.Int(l_oRow, "FUNCTION_ID"));
                }
                m_setFunctions = l_setFunctions;
            }
            return m_setFunctions.Contains((int)p_eFunction);
        }
        #endregion

        #region User information and update
        /// <summary>
        /// Attributes of a user of the workgroup as XML; fails when the user does not exist.
        /// </summary>
        public string getUserXMLInfo(string p_strUser)
        {
            DataRow l_oRow = m_ReadUser(WorkgroupInfos, p_strUser);
            if (l_oRow == null)
            {
                throw new UMAPIException(ExceptionMessagesEnum.UnknownUserUMAPIException, CultureInfo.CurrentUICulture);
            }
            UMAPIUser l_oUser = new UMAPIUser();
            l_oUser.LoadFrom(l_oRow);
            return new XElement("user",
                new XAttribute("code", l_oUser.Code),
                new XAttribute("description", l_oUser.Description),
                new XAttribute("email", l_oUser.EMail),
                new XAttribute("active", l_oUser.Active),
                new XAttribute("virtual", l_oUser.Virtual ? "1" : "0"),
                new XAttribute("securitylevel", (int)l_oUser.SecurityLevel),
                new XAttribute("authenticationtype", (int)l_oUser.AuthenticationType),
                new XAttribute("lang", l_oUser.Lang),
                new XAttribute("twofactorauth", l_oUser.TwoFactorAuth)).ToString();
        }

        /// <summary>
        /// Writes the user's attributes to his row.
        /// </summary>
        public void Update()
        {
            UMDatabase.Execute(WorkgroupInfos,
                "UPDATE UM_USERS SET DESCRIPTION = ?, EMAIL = ?, ACTIVE = ?, VIRTUAL = ?, SECURITY_LEVEL = ?, AUTHENTICATION_TYPE = ?, AUTHENTICATE_X509 = ?, " +
                "VALID_TILL_DATE = ?, IS_DEFAULT_PASSWORD = ?, LANG = ?, TWO_FACTOR_AUTH = ? WHERE USER_CODE = ?",
                m_AttributeValues(Code));
        }
        #endregion

        #region Internals
        /// <summary>
        /// Writes a new row for the user (with his password when he has one).
        /// </summary>
        internal void Insert(WorkgroupInfos p_oWkg)
        {
            List<object> l_lstValues = new List<object>(m_AttributeValues(Code));
            l_lstValues.Add(m_Password == null ? null : m_Password.Salt);
            l_lstValues.Add(m_Password == null ? null : m_Password.Hash);
            l_lstValues.Add(m_Password == null ? (object)null : DateTime.Now);
            UMDatabase.Execute(p_oWkg,
                "INSERT INTO UM_USERS (DESCRIPTION, EMAIL, ACTIVE, VIRTUAL, SECURITY_LEVEL, AUTHENTICATION_TYPE, AUTHENTICATE_X509, VALID_TILL_DATE, " +
                "IS_DEFAULT_PASSWORD, LANG, TWO_FACTOR_AUTH, USER_CODE, PASSWORD_SALT, PASSWORD_HASH, PASSWORD_DATE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                l_lstValues.ToArray());
        }

        private object[] m_AttributeValues(string p_strCode)
        {
            return new object[] {
                Description ?? "", EMail ?? "", Active ?? "1", Virtual ? 1 : 0, (int)SecurityLevel, (int)AuthenticationType, AuthenticateX509 ? 1 : 0,
                ValidTillDate == DateTime.MinValue ? (object)null : ValidTillDate, IsDefaultPassword ? 1 : 0,
                String.IsNullOrEmpty(Lang) ? Schema.TBL_UMAPI_USERS.COL_LANG_VALUES.LANG_UNDEFINED : Lang, TwoFactorAuth ?? "0", p_strCode };
        }

        /// <summary>
        /// A copy of the user's values at this moment, on the given workgroup.
        /// </summary>
        internal UMAPIUser CopyFor(WorkgroupInfos p_oWkg)
        {
            UMAPIUser l_oCopy = (UMAPIUser)MemberwiseClone();
            l_oCopy.m_oWkg = p_oWkg ?? m_oWkg;
            l_oCopy.m_oProfiles = null;
            l_oCopy.m_setFunctions = null;
            l_oCopy.m_oSystemAudit = null;
            l_oCopy.m_oStmtAccAudit = null;
            l_oCopy.m_oStmtDelAudit = null;
            l_oCopy.m_oStmtExpAudit = null;
            l_oCopy.m_oStmtGrpAudit = null;
            l_oCopy.m_oStmtImpAudit = null;
            l_oCopy.m_oStmtIntraAudit = null;
            l_oCopy.m_oStmtOpeAudit = null;
            l_oCopy.m_oStmtRptAudit = null;
            l_oCopy.m_oStmtStatusAudit = null;
            return l_oCopy;
        }

        internal static UMAPIUser FromRow(DataRow p_oRow, WorkgroupInfos p_oWkg)
        {
            UMAPIUser l_oUser = new UMAPIUser();
            l_oUser.m_oWkg = p_oWkg;
            l_oUser.LoadFrom(p_oRow);
            return l_oUser;
        }

        internal void LoadFrom(DataRow p_oRow)
        {
            Code = UMDatabase.Str(p_oRow, "USER_CODE");
            Description = UMDatabase.Str(p_oRow, "DESCRIPTION");
            EMail = UMDatabase.Str(p_oRow, "EMAIL");
            Active = UMDatabase.Str(p_oRow, "ACTIVE");
            Virtual = UMDatabase.Int(p_oRow, "VIRTUAL") != 0;
            SecurityLevel = (UmapiSecurityLevelEnum)UMDatabase.Int(p_oRow, "SECURITY_LEVEL");
            AuthenticationType = (UmapiUserAuthenticationType)UMDatabase.Int(p_oRow, "AUTHENTICATION_TYPE");
            AuthenticateX509 = UMDatabase.Int(p_oRow, "AUTHENTICATE_X509") != 0;
            ValidTillDate = UMDatabase.Date(p_oRow, "VALID_TILL_DATE");
            IsDefaultPassword = UMDatabase.Int(p_oRow, "IS_DEFAULT_PASSWORD") != 0;
            Lang = UMDatabase.Str(p_oRow, "LANG");
            TwoFactorAuth = UMDatabase.Str(p_oRow, "TWO_FACTOR_AUTH");
            m_Password = m_PasswordOf(p_oRow);
            m_dtPasswordDate = UMDatabase.Date(p_oRow, "PASSWORD_DATE");
        }

        private static CPassword m_PasswordOf(DataRow p_oRow)
        {
            return new CPassword(UMDatabase.Str(p_oRow, "PASSWORD_SALT") + ":" + UMDatabase.Str(p_oRow, "PASSWORD_HASH"), false);
        }

        /// <summary>
        /// Row of a user (columns _USER_COLUMNS_), null when absent.
        /// </summary>
        private static DataRow m_ReadUser(WorkgroupInfos p_oWkg, string p_strUser)
        {
            DataTable l_oTable = UMDatabase.Query(p_oWkg, "SELECT " + _USER_COLUMNS_ + " FROM UM_USERS U WHERE U.USER_CODE = ?", p_strUser ?? "");
            return l_oTable.Rows.Count > 0 ? l_oTable.Rows[0] : null;
        }
        #endregion
    }
}

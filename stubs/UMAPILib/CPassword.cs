// Stand-in for UMAPILib.CPassword, a user's password as the user-management library keeps it: salted PBKDF2 hash,
// never the clear text.
using System;
using System.Security.Cryptography;

namespace UMAPILib
{
    public class CPassword
    {
        private const int _SALT_SIZE_ = 16;
        private const int _HASH_SIZE_ = 32;
        private const int _ITERATIONS_ = 10000;

        #region Constructor
        /// <summary>
        /// p_bClearText true: p_strPassword is the clear password, hashed here with a new salt.
        /// p_bClearText false: p_strPassword is a stored "salt:hash" pair (base64).
        /// </summary>
        public CPassword(string p_strPassword, bool p_bClearText)
        {
            if (p_bClearText)
            {
                byte[] l_aSalt = new byte[_SALT_SIZE_];
                using (RandomNumberGenerator l_oRng = RandomNumberGenerator.Create())
                {
                    l_oRng.GetBytes(l_aSalt);
                }
                Salt = Convert.ToBase64String(l_aSalt);
                Hash = m_Hash(p_strPassword ?? "", l_aSalt);
            }
            else
            {
                string[] l_aParts = (p_strPassword ?? "").Split(':');
                Salt = l_aParts[0];
                Hash = l_aParts.Length > 1 ? l_aParts[1] : "";
            }
        }
        #endregion

        #region Internals
        internal string Salt { get; private set; }
        internal string Hash { get; private set; }

        /// <summary>
        /// True when p_strPassword is the password this object holds.
        /// </summary>
        internal bool Verify(string p_strPassword)
        {
            if (String.IsNullOrEmpty(Salt) || String.IsNullOrEmpty(Hash))
            {
                return false;
            }
            return String.Equals(m_Hash(p_strPassword ?? "", Convert.FromBase64String(Salt)), Hash, StringComparison.Ordinal);
        }

        private static string m_Hash(string p_strPassword, byte[] p_aSalt)
        {
            using (Rfc2898DeriveBytes l_oKdf = new Rfc2898DeriveBytes(p_strPassword, p_aSalt, _ITERATIONS_))
            {
                return Convert.ToBase64String(l_oKdf.GetBytes(_HASH_SIZE_));
            }
        }
        #endregion
    }
}

// Stand-in for XRTLogin.Login, the sign-in library's look-up of a workgroup's XCS database: the connection string comes
// from the data links (remoteclient stand-in), product CS, database owner account.
using System;
using remoteclient;

namespace XRTLogin
{
    public class Login
    {
        /// <summary>
        /// Connection string of the workgroup's XCS database.
        /// </summary>
        public string getWorkgroupXCSConnString(string p_strWorkgroup)
        {
            IDataLink l_oLink = null;
            IXDLOCOM l_oXdlo = new CDComXDLO().GetRemoteXDLO();
            try
            {
                IDataLinksGroup l_oGroup = l_oXdlo.GetDLGroups().Find(p_strWorkgroup);
                if (l_oGroup != null) l_oLink = l_oGroup.GetDataLinks().Find("CS");
            }
            finally
            {
                l_oXdlo.CloseSession();
            }
            if (l_oLink == null) throw new ArgumentException("Unknown workgroup [" + p_strWorkgroup + "]");
            return l_oLink.GetConnStrDBO();
        }
    }
}

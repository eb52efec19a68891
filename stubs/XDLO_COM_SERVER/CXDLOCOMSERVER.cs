// Stand-in for XDLO_COM_SERVER.CXDLOCOMSERVER, the data-link (XDLO) COM server (class id
// FDE5ACC8-946D-4550-B2C9-D472383567AF). Open() loads the data-link file (environment variable XDLO_DATALINKS)
// through a remoteclient session and keeps that session until Close().
using System;
using System.Runtime.InteropServices;

using remoteclient;

namespace XDLO_COM_SERVER
{
    [ComVisible(true)]
    [Guid("FDE5ACC8-946D-4550-B2C9-D472383567AF")]
    public class CXDLOCOMSERVER
    {
        private IXDLOCOM m_oSession;

        /// <summary>
        /// Starts serving the data links: fails when the data-link file cannot be read.
        /// </summary>
        public void Open()
        {
            Close();
            m_oSession = new CDComXDLO().GetRemoteXDLO();
        }

        /// <summary>
        /// Stops serving the data links.
        /// </summary>
        public void Close()
        {
            if (m_oSession != null)
            {
                m_oSession.CloseSession();
                m_oSession = null;
            }
        }
    }
}

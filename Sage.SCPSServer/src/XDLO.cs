using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Text;

using remoteclient;
using SwaggerWcf.Attributes;

namespace Sage.SCPSServer
{
    #region XDLO Service
    /// <summary>
    /// Front of the data-link (XDLO) server: the host hands it the COM server it opened. Each
    /// client gets a session on the data-link server, closed once it stays unused for
    /// ClientSessionTimeout seconds (RemoveClientSession, called by the host's worker).
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/XDLO")]
    public class XDLO : IXDLO
    {
        public static bool Debug = false;
        public static bool Verbose = false;
        public static int ClientSessionTimeout = 60;
        public static XDLO_COM_SERVER.CXDLOCOMSERVER m_oComServer = null;

        private class ClientSession
        {
            public IXDLOCOM m_oSession;
            public DateTime m_dtLastUse;
        }

        // client (remote address) -> its session on the data-link server
        private static readonly Dictionary<string, ClientSession> m_dicClientSessions = new Dictionary<string, ClientSession>();

        public XDLO()
        {
        }

        #region Areyouready
        /// <summary>
        /// "Ok" when the caller's session on the data-link server answers.
        /// </summary>
        [SwaggerWcfTag("XDLO")]
        public Stream Areyouready()
        {
            if (Debug)
            {
                Console.WriteLine("XDLO Areyouready method has been called");
            }
            string strResponse = "Ok";

            try
            {
                m_GetClientSession(m_GetClient()).GetDLGroups();
            }
            catch (Exception e)
            {
                strResponse = e.Message;
                if (Debug)
                {
                    Console.WriteLine("Areyouready error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "]");
                }
            }

            return new MemoryStream(Encoding.UTF8.GetBytes(strResponse));
        }
        #endregion

        #region Client sessions
        private static string m_GetClient()
        {
            string l_strClient = "local";
            if (OperationContext.Current != null && OperationContext.Current.IncomingMessageProperties.ContainsKey(RemoteEndpointMessageProperty.Name))
            {
                RemoteEndpointMessageProperty l_oRemote = (RemoteEndpointMessageProperty)OperationContext.Current.IncomingMessageProperties[RemoteEndpointMessageProperty.Name];
                l_strClient = l_oRemote.Address;
            }
            return l_strClient;
        }

        private static IXDLOCOM m_GetClientSession(string p_strClient)
        {
            lock (m_dicClientSessions)
            {
                ClientSession l_oClientSession;
                if (!m_dicClientSessions.TryGetValue(p_strClient, out l_oClientSession))
                {
                    l_oClientSession = new ClientSession();
                    l_oClientSession.m_oSession = new CDComXDLO().GetRemoteXDLO();
                    m_dicClientSessions.Add(p_strClient, l_oClientSession);

                    if (Verbose)
                    {
                        Console.WriteLine("XDLO client session opened [" + p_strClient + "]");
                    }
                    Trace.TraceInformation("XDLO client session opened [" + p_strClient + "]");
                }
                l_oClientSession.m_dtLastUse = DateTime.Now;

                return l_oClientSession.m_oSession;
            }
        }

        /// <summary>
        /// Number of client sessions open on the data-link server.
        /// </summary>
        public static int ClientSessionCount
        {
            get
            {
                lock (m_dicClientSessions)
                {
                    return m_dicClientSessions.Count;
                }
            }
        }

        /// <summary>
        /// Closes the client sessions unused for more than ClientSessionTimeout seconds.
        /// </summary>
        public static void RemoveClientSession()
        {
            List<KeyValuePair<string, ClientSession>> l_lstExpired;
            lock (m_dicClientSessions)
            {
                DateTime l_dtLimit = DateTime.Now.AddSeconds(-ClientSessionTimeout);
                l_lstExpired = m_dicClientSessions.Where(l_oPair => l_oPair.Value.m_dtLastUse < l_dtLimit).ToList();
                foreach (KeyValuePair<string, ClientSession> l_oPair in l_lstExpired)
                {
                    m_dicClientSessions.Remove(l_oPair.Key);
                }
            }

            foreach (KeyValuePair<string, ClientSession> l_oPair in l_lstExpired)
            {
                m_CloseSession(l_oPair.Value.m_oSession);

                if (Verbose)
                {
                    Console.WriteLine("XDLO client session expired [" + l_oPair.Key + "]");
                }
                Trace.TraceInformation("XDLO client session expired [" + l_oPair.Key + "]");
            }
        }

        private static void m_CloseSession(IXDLOCOM p_oSession)
        {
            try
            {
                p_oSession.CloseSession();
            }
            catch (Exception e)
            {
                if (Debug)
                {
                    Console.WriteLine("CloseSession error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "]");
                }
            }
        }
        #endregion

        #region CheckXDLO / ExitXDLO
        /// <summary>
        /// Checks at start that the data-link server lists its workgroups; a failure is logged only.
        /// </summary>
        public static void CheckXDLO()
        {
            try
            {
                IXDLOCOM l_oRemoteXDLO = new CDComXDLO().GetRemoteXDLO();
                IDataLinksGroups l_oGroups = l_oRemoteXDLO.GetDLGroups();
                for (int l_iCpt = 1; l_iCpt <= l_oGroups.Count; l_iCpt++)
                {
                    Trace.TraceInformation("XDLO workgroup : " + l_oGroups[l_iCpt].Name);
                    if (Debug || Verbose)
                    {
                        Console.WriteLine("XDLO workgroup : " + l_oGroups[l_iCpt].Name);
                    }
                }
                l_oRemoteXDLO.CloseSession();
            }
            catch (Exception e)
            {
                Trace.TraceError("CheckXDLO error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "]");
                if (Debug)
                {
                    Console.WriteLine("CheckXDLO error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            Trace.Flush();
        }

        /// <summary>
        /// Closes every client session (the host stops).
        /// </summary>
        public static void ExitXDLO()
        {
            List<ClientSession> l_lstSessions;
            lock (m_dicClientSessions)
            {
                l_lstSessions = m_dicClientSessions.Values.ToList();
                m_dicClientSessions.Clear();
            }
            foreach (ClientSession l_oClientSession in l_lstSessions)
            {
                m_CloseSession(l_oClientSession.m_oSession);
            }
            Trace.Flush();
        }
        #endregion
    }
    #endregion
}

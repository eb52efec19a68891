using System;
using System.Net;

namespace CYVOVO
{
    /// <summary>
    /// WebClient whose requests wait Timeout milliseconds for the service.
    /// </summary>
    public class WebClientEx : WebClient
    {
        public int Timeout { get; set; } = 100000;

        protected override WebRequest GetWebRequest(Uri address)
        {
            WebRequest t_oRequest = base.GetWebRequest(address);
            t_oRequest.Timeout = Timeout;
            return t_oRequest;
        }
    }
}

using System;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using System.Text;

using SwaggerWcf.Attributes;

namespace Sage.SCPSServer
{
    #region Traces Service
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/Traces")]
    public class Traces : ITraces
    {
        public static bool Debug = false;

        public Traces()
        {
        }

        [SwaggerWcfTag("Traces")]
        public Stream Areyouready()
        {
            if (Debug)
            {
                Console.WriteLine("Traces Areyouready method has been called");
            }
            string strResponse = "Ok";

            return new MemoryStream(Encoding.UTF8.GetBytes(strResponse));
        }
    }
    #endregion
}

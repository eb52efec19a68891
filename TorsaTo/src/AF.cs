using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text;
using System.Threading;

namespace TorsaTo
{
    [ServiceContract]
    public interface IAF
    {
        #region Methods
        [OperationContract, WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare, UriTemplate = "areyouready")]
        [SwaggerWcfPath("Are You Ready", "Test if the service is started.")]
        Stream Areyouready();
        #endregion
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/DTSAF")]
    public class AF : IAF
    {
        // Debug mode
        public static bool Debug = false;

        // Default widget model of the tenants (set by the host)
        public static string DefaultWidgetModel = "";

        // Events of the AF task 1 workers per workgroup (set by the host)
        public static Dictionary<string, AutoResetEvent> ShutdownAfEventTask1 = new Dictionary<string, AutoResetEvent>();

        public AF()
        {
        }

        ~AF()
        {
            Trace.Flush();
        }

        #region Methods

        [SwaggerWcfTag("AF")]
        public Stream Areyouready()
        {
            string strResponse = "Ok";

            return new MemoryStream(Encoding.UTF8.GetBytes(strResponse));
        }

        #endregion
    }
}

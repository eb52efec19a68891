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
    public interface ITRANSPORT
    {
        #region Methods
        [OperationContract, WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare, UriTemplate = "areyouready")]
        [SwaggerWcfPath("Are You Ready", "Test if the service is started.")]
        Stream Areyouready();
        #endregion
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/DTSTRANSPORT")]
    public class TRANSPORT : ITRANSPORT
    {
        // Debug mode
        public static bool Debug = false;

        // User of the transport service (set by the host)
        public static string TrsPrtSrvcUser = "XRT";

        // Default widget model of the tenants (set by the host)
        public static string DefaultWidgetModel = "";

        public TRANSPORT()
        {
        }

        ~TRANSPORT()
        {
            Trace.Flush();
        }

        #region Methods

        [SwaggerWcfTag("TRANSPORT")]
        public Stream Areyouready()
        {
            string strResponse = "Ok";

            return new MemoryStream(Encoding.UTF8.GetBytes(strResponse));
        }

        #endregion
    }
}

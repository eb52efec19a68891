using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCPSServer
{
    [ServiceContract]
    public interface ITraces
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "areyouready", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Stream Areyouready();
    }
}

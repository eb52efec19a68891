using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCPSServer
{
    [ServiceContract]
    public interface IHome
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "areyouready", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Stream Areyouready();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "homepage", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        void HomePage(Stream data);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "productversions", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Home.VersionRep ProductVersions();
    }
}

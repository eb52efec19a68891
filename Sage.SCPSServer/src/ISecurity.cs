using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCPSServer
{
    [ServiceContract]
    public interface ISecurity
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "getconnectionstring", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Security.ConnectionStringRep GetConnectionString(Security.ConnectionStringReq p_oDataReq);
    }
}

using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCPSServer
{
    [ServiceContract]
    public interface IEnvironment
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workgrouplist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Environment.WorkgroupListRep WorkgroupList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "licenselist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Environment.LicenseListRep LicenseList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "licensedetails", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Environment.LicenseDetailsRep LicenseDetails(Environment.LicenseDetailsReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "licensecreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Environment.LicenseCreateRep LicenseCreate(Environment.LicenseCreateReq p_oDataReq);
    }
}

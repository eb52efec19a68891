using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCPSServer
{
    [ServiceContract]
    public interface IRights
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "checkobjectsldap", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Rights.RetourParamsCheckObjectsLDAP CheckObjectsLDAP(Rights.DataParamsCheckObjectsLDAP p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "userlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Rights.UserListRep UserList(Rights.UserListReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "profilelist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Rights.ProfileListRep ProfileList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "functionrights", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Rights.FunctionRightsRep FunctionRights(Rights.FunctionRightsReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "pwdinfos", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Rights.PwdInfosRep PwdInfos();
    }
}

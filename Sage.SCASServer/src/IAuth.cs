using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCASServer
{
    /// <summary>
    /// Contract of the authentication service: every operation is a POST of a JSON body at the
    /// operation name in lower case (RefreshTokenWeb takes no body).
    /// </summary>
    [ServiceContract]
    public interface IAuth
    {
        #region Service sign-in and tokens
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "generatetoken", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        GenerateTokenRep GenerateToken(GenerateTokenReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "loginsrvc", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        LoginSrvcRep LoginSrvc(LoginSrvcReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "refreshtoken", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        RefreshTokenRep RefreshToken(RefreshTokenReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "refreshtokenweb", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        RefreshTokenWebRep RefreshTokenWeb();
        #endregion

        #region Users and passwords
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "login", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        LoginRep Login(LoginReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "checkuser", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        CheckUserRep CheckUser(CheckUserReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "chgpwdexporbyrule", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        ResponseChgPwdExpOrByRule ChgPwdExpOrByRule(RequestChgPwdExpOrByRule l_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "chgpwdbyaction", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        ResponseChgPwdByAction ChgPwdByAction(RequestChgPwdByAction p_oReq);
        #endregion
    }
}

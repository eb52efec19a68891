using System.ServiceModel;
using System.ServiceModel.Web;

namespace TorsaTo
{
    /// <summary>
    /// Contract of the DTS service : one POST JSON operation per public operation of the class, named after it in
    /// lower case.
    /// </summary>
    [ServiceContract]
    public interface IDTS
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtworkadd", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtWorkAddRep ApifmtWorkAdd(DTS.ApifmtWorkAddReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtworkdel", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtWorkDelRep ApifmtWorkDel(DTS.ApifmtWorkDelReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtworkupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtWorkUpdateRep ApifmtWorkUpdate(DTS.ApifmtWorkUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtworkdata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtWorkDataRep ApifmtWorkData(DTS.ApifmtWorkDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtpostworksync", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtPostWorkSyncRep ApifmtPostWorkSync(DTS.ApifmtPostWorkSyncReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtpostwork", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtPostWorkRep ApifmtPostWork(DTS.ApifmtPostWorkReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtproductlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtProductListRep ApifmtProductList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtfamilylist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtFamilyListRep ApifmtFamilyList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtformatlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtFormatListRep ApifmtFormatList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtprojectlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtProjectListRep ApifmtProjectList(DTS.ApifmtProjectListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtprojectadd", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtProjectAddRep ApifmtProjectAdd(DTS.ApifmtProjectAddReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtprojectdel", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtProjectDelRep ApifmtProjectDel(DTS.ApifmtProjectDelReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtprojectupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtProjectUpdateRep ApifmtProjectUpdate(DTS.ApifmtProjectUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apifmtworklist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        DTS.ApifmtWorkListRep ApifmtWorkList(DTS.ApifmtWorkListReq p_oReq);
    }
}

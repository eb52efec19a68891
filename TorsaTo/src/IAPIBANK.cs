using System.ServiceModel;
using System.ServiceModel.Web;

namespace TorsaTo
{
    /// <summary>
    /// Contract of the APIBANK service : one POST JSON operation per public operation of the class, named after it in
    /// lower case.
    /// </summary>
    [ServiceContract]
    public interface IAPIBANK
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "apibkcopyrightsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.ApiBkCopyrightsGetRep ApiBkCopyrightsGet(APIBANK.ApiBkCopyrightsGetReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbanksrvclist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankSrvcListRep AfterBankSrvcList(APIBANK.AfterBankSrvcListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbanksrvcdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankSrvcDeleteRep AfterBankSrvcDelete(APIBANK.AfterBankSrvcDeleteReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbankmanagesrvcinfo", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankManageSrvcInfotRep AfterBankManageSrvcInfo(APIBANK.AfterBankManageSrvcInfoReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbankproducts", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankProductsRep AfterBankProducts(APIBANK.AfterBankProductsReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbanksupportedbanks", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankSupportedBanksRep AfterBankSupportedBanks();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbankconfiguretedbanks", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankConfiguretedBanksRep AfterBankConfiguretedBanks();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbankgetconfig", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankGetConfigRep AfterBankGetConfig();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "afterbanksetconfig", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        APIBANK.AfterBankSetConfigRep AfterBankSetConfig(APIBANK.AfterBankSetConfigReq p_oDataReq);
    }
}

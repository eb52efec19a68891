using System.ServiceModel;
using System.ServiceModel.Web;

namespace Sage.SCPSServer
{
    [ServiceContract]
    public interface ITransco
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "tablelist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourTableList TableList();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "tabledelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourTableDelete TableDelete(Transco.DataTableDelete data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "tablecolumns", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourTableColumns TableColumns(Transco.DataTableColumns data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "tableupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourTableUpdate TableUpdate(Transco.DataTableUpdate data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "tablecreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourTableUpdate TableCreate(Transco.DataTableCreate data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "correspondancelist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourCorrespondanceList CorrespondanceList(Transco.DataCorrespondanceList data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "correspondancetranslate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.CorrespondanceTranslateRep CorrespondanceTranslate(Transco.CorrespondanceTranslateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "correspondancedelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourCorrespondanceDelete CorrespondanceDelete(Transco.DataCorrespondanceDelete data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "correspondanceupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourCorrespondanceUpdate CorrespondanceUpdate(Transco.DataCorrespondanceUpdate data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "correspondanceduplicate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourCorrespondanceDuplicate CorrespondanceDuplicate(Transco.DataCorrespondanceDuplicate data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "correspondancecreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourCorrespondanceUpdate CorrespondanceCreate(Transco.DataCorrespondanceCreate data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "fileimport", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        Transco.RetourFileImport FileImport(Transco.DataFileImport data_in);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "fileexport", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        System.IO.Stream FileExport(Transco.DataFileExport data_in);
    }
}

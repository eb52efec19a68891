using System.ServiceModel;
using System.ServiceModel.Web;

namespace TorsaTo
{
    /// <summary>
    /// Contract of the PAY service : one POST JSON operation per public operation of the class, named after it in
    /// lower case; the bank redirects (InitBankApiToken, ManageBankApiOtp) are GETs, as banks send them without the
    /// session headers.
    /// </summary>
    [ServiceContract]
    public interface IPAY
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paypostunitinst", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayPostUnitInstRep PayPostUnitInst(PAY.PayPostUnitInstReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payvalidunitinst", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayValidUnitInstRep PayValidUnitInst(PAY.PayValidUnitInstReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "bankapilist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.BankApiRep BankApiList();

        [OperationContract, WebGet(UriTemplate = "initbankapitoken/{bank}")]
        void InitBankApiToken(string bank);

        [OperationContract, WebGet(UriTemplate = "managebankapiotp/{bank}")]
        void ManageBankApiOtp(string bank);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "checktrnref", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CheckTrnRefRep CheckTrnRef(PAY.CheckTrnRefReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payjoblist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayJobListRep PayJobList(PAY.PayJobListReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payjsonflowori", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayJsonFlowOriRep PayJsonFlowOri(PAY.PayJsonFlowOriReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payposttrntoctrl", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayPostTrnToCtrlRep PayPostTrnToCtrl(PAY.PayPostTrnToCtrlReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payfiletracking", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayFileTrackingRep PayFileTracking(PAY.PayFileTrackingReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workflowlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.WorkflowListRep WorkflowList(PAY.WorkflowListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payfiledownload", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayFileDownloadRep PayFileDownload(PAY.PayFileDownloadReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "sxacodetrnissuingagentbic", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.SxaCodetrnIssuingagentbicRep SxaCodetrnIssuingagentbic(PAY.SxaCodetrnIssuingagentbicReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "frpsessionconninfo", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.FrpSessionConnInfoRep FrpSessionConnInfo(PAY.FrpSessionConnInfoReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workflowcreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.WorkflowCreateRep WorkflowCreate(PAY.WorkflowCreateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workflowupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.WorkflowUpdateRep WorkflowUpdate(PAY.WorkflowUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workflowdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.WorkflowDeleteRep WorkflowDelete(PAY.WorkflowDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workflowactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.WorkflowActivateRep WorkflowActivate(PAY.WorkflowActivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "workflowdeactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.WorkflowDeactivateRep WorkflowDeactivate(PAY.WorkflowDeactivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "followtrncrtl", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.FollowTrnCrtlRep FollowTrnCrtl(PAY.FollowTrnCrtlReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paysecjoblist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PaySecJobListRep PaySecJobList(PAY.PaySecJobListReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paysecjsonflowrequest", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PaySecJsonFlowRequestRep PaySecJsonFlowRequest(PAY.PaySecJsonFlowRequestReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paysecjsonflowresponse", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PaySecJsonFlowResponseRep PaySecJsonFlowResponse(PAY.PaySecJsonFlowResponseReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paysecjobdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PaySecJobDeleteRep PaySecJobDelete(PAY.PaySecJobDeleteReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paysecjobrelaunch", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PaySecJobRelaunchRep PaySecJobRelaunch(PAY.PaySecJobRelaunchReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlproclist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocListRep CtrlprocList(PAY.CtrlprocListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlprocmonitoring", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocMonitoringRep CtrlprocMonitoring(PAY.CtrlprocMonitoringReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paycopyrightsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayCopyrightsGetRep PayCopyrightsGet(PAY.PayCopyrightsGetReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefileparentlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileParentListRep PayManageFileParentList(PAY.PayManageFileParentListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefileparentdatalist/{fileid}", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileParentDataListRep PayManageFileParentDataList(string fileid, PAY.PayManageFileParentDataListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefileedition", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileEditionRep PayManageFileEdition(PAY.PayManageFileEditionReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefiledropout", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileDropOutRep PayManageFileDropOut(PAY.PayManageFileDropOutReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefileendworkflow", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileEndWorkFlowRep PayManageFileEndWorkFlow(PAY.PayManageFileEndWorkFlowReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagegenlinkfile", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageGenLinkFileRep PayManageGenLinkFile(PAY.PayManageGenLinkFileReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefilechildlist/{fileid}", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileChildListRep PayManageFileChildList(string fileid, PAY.PayManageFileChildListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefiledellinkfile", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileDelLinkFileRep PayManageFileDelLinkFile(PAY.PayManageFileDelLinkFileReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefileendworkflowlinkfile", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileEndWorkFlowLinkFileRep PayManageFileEndWorkFlowLinkFile(PAY.PayManageFileEndWorkFlowLinkFileReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefilemodifdata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileModifDataRep PayManageFileModifData(PAY.PayManageFileModifDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "paymanagefilereinitdata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayManageFileReinitDataRep PayManageFileReinitData(PAY.PayManageFileReinitDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intfiletopayfile", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.RetourPayFile IntFileToPayFile(PAY.DataPayIntFile p_oDPIF);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payposttrn", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayPostTrnRep PayPostTrn(PAY.PayPostTrnReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "followbatch", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.FollowBatchRep FollowBatch(PAY.FollowBatchReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "payfilegen", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.PayFileGenRep PayFileGen(PAY.PayFileGenReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlproccreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocCreateRep CtrlprocCreate(PAY.CtrlprocCreateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlprocupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocUpdateRep CtrlprocUpdate(PAY.CtrlprocUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlprocdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocDeleteRep CtrlprocDelete(PAY.CtrlprocDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlprocactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocActivateRep CtrlprocActivate(PAY.CtrlprocActivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "ctrlprocdeactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        PAY.CtrlprocDeactivateRep CtrlprocDeactivate(PAY.CtrlprocDeactivateReq p_oReq);
    }
}

using System.ServiceModel;
using System.ServiceModel.Web;

namespace TorsaTo
{
    /// <summary>
    /// Contract of the BKSTMT service : one POST JSON operation per public operation of the class, named after it in
    /// lower case.
    /// </summary>
    [ServiceContract]
    public interface IBKSTMT
    {
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationdetailslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationDetailsListRep OperationDetailsList(BKSTMT.OperationDetailsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationgetdatatoctrl", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationGetDataToCtrlRep OperationGetDataToCtrl(BKSTMT.OperationGetDataToCtrlReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationoptionsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationOptionsGetRep OperationOptionsGet();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationoptionssave", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationOptionsSaveRep OperationOptionsSave(BKSTMT.OperationOptionsSaveReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "statusfileslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.StatusFilesListRep StatusFilesList(BKSTMT.StatusFilesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "statusremittanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.StatusRemittancesListRep StatusRemittancesList(BKSTMT.StatusRemittancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "statustransactionslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.StatusTransactionsListRep StatusTransactionsList(BKSTMT.StatusTransactionsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "statusoptionsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.StatusOptionsGetRep StatusOptionsGet();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "statusoptionssave", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.StatusOptionsSaveRep StatusOptionsSave(BKSTMT.StatusOptionsSaveReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountbalanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountBalancesListRep AccountBalancesList(BKSTMT.AccountBalancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountbalanceshisto", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountBalancesHistoRep AccountBalancesHisto(BKSTMT.AccountBalancesHistoReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountbalancescorrect", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountBalancesCorrectRep AccountBalancesCorrect(BKSTMT.AccountBalancesCorrectReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accounttransactionslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountTransactionsListRep AccountTransactionsList(BKSTMT.AccountTransactionsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountdetailslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountDetailsListRep AccountDetailsList(BKSTMT.AccountDetailsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountoptionsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountOptionsGetRep AccountOptionsGet();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountoptionssave", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountOptionsSaveRep AccountOptionsSave(BKSTMT.AccountOptionsSaveReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportcreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportCreateRep ReportingReportCreate(BKSTMT.ReportingReportCreateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportUpdateRep ReportingReportUpdate(BKSTMT.ReportingReportUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportDeleteRep ReportingReportDelete(BKSTMT.ReportingReportDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportActivateRep ReportingReportActivate(BKSTMT.ReportingReportActivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportdeactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportDeactivateRep ReportingReportDeactivate(BKSTMT.ReportingReportDeactivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "rptgenlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.RptGenListRep RptGenList(BKSTMT.RptGenListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "rptgendelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.RptGenDeleteRep RptGenDelete(BKSTMT.RptGenDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "rptgengetfile", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.RptGenGetFileRep RptGenGetFile(BKSTMT.RptGenGetFileReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "grouplist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupListRep GroupList(BKSTMT.GroupListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "widgetgroupparam", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.WidgetGroupParamRep WidgetGroupParam();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "groupdatalist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupDataListRep GroupDataList(BKSTMT.GroupDataListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "groupcreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupCreateRep GroupCreate(BKSTMT.GroupCreateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "groupupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupUpdateRep GroupUpdate(BKSTMT.GroupUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "groupgetdata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupGetDataRep GroupGetData(BKSTMT.GroupGetDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "groupdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupDeleteRep GroupDelete(BKSTMT.GroupDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "groupimportbatch", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.GroupImportBatchRep GroupImportBatch(BKSTMT.GroupImportBatchReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deletelist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteListRep DeleteList(BKSTMT.DeleteListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deletecreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteCreateRep DeleteCreate(BKSTMT.DeleteCreateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deleteupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteUpdateRep DeleteUpdate(BKSTMT.DeleteUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deleteforuserlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteForUserListRep DeleteForUserList(BKSTMT.DeleteForUserListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deletedata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteDataRep DeleteData(BKSTMT.DeleteDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deletedel", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteDelRep DeleteDel(BKSTMT.DeleteDelReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deleteactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteActivateRep DeleteActivate(BKSTMT.DeleteActivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "deletedeactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.DeleteDeactivateRep DeleteDeactivate(BKSTMT.DeleteDeactivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "publishingpdf", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.PublishingPdfRep PublishingPdf(BKSTMT.PublishingPdfReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "auditoptionsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AuditOptionsGetRep AuditOptionsGet();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradayconsolidatedbalanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayConsolidatedBalancesListRep IntradayConsolidatedBalancesList(BKSTMT.IntradayConsolidatedBalancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradaybankbalanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayBankBalancesListRep IntradayBankBalancesList(BKSTMT.IntradayBankBalancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradaybalanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayBalancesListRep IntradayBalancesList(BKSTMT.IntradayBalancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradaytransactionslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayTransactionsListRep IntradayTransactionsList(BKSTMT.IntradayTransactionsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradaydetailslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayDetailsListRep IntradayDetailsList(BKSTMT.IntradayDetailsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradayoptionsget", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayOptionsGetRep IntradayOptionsGet();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "intradayoptionssave", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.IntradayOptionsSaveRep IntradayOptionsSave(BKSTMT.IntradayOptionsSaveReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "widgetimportparam", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.WidgetImportParamRep WidgetImportParam();

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "bspostimport", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.BsPostImportRep BsPostImport(BKSTMT.BsPostImportReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "bsfollowimport", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.BsFollowImportRep BsFollowImport(BKSTMT.BsFollowImportReq p_oDataReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountconsolidatedbalanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountConsolidatedBalancesListRep AccountConsolidatedBalancesList(BKSTMT.AccountConsolidatedBalancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountconsolidatedbalanceshisto", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountConsolidatedBalancesHistoRep AccountConsolidatedBalancesHisto(BKSTMT.AccountConsolidatedBalancesHistoReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountbankbalanceslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountBankBalancesListRep AccountBankBalancesList(BKSTMT.AccountBankBalancesListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "accountbankbalanceshisto", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.AccountBankBalancesHistoRep AccountBankBalancesHisto(BKSTMT.AccountBankBalancesHistoReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportListRep ExportingExportList(BKSTMT.ExportingExportListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportdata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportDataRep ExportingExportData(BKSTMT.ExportingExportDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportforuserlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportForUserListRep ExportingExportForUserList(BKSTMT.ExportingExportForUserListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportcreate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportCreateRep ExportingExportCreate(BKSTMT.ExportingExportCreateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportupdate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportUpdateRep ExportingExportUpdate(BKSTMT.ExportingExportUpdateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportdelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportDeleteRep ExportingExportDelete(BKSTMT.ExportingExportDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportActivateRep ExportingExportActivate(BKSTMT.ExportingExportActivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "exportingexportdeactivate", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExportingExportDeactivateRep ExportingExportDeactivate(BKSTMT.ExportingExportDeactivateReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "expgenlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExpGenListRep ExpGenList(BKSTMT.ExpGenListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "expgendelete", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExpGenDeleteRep ExpGenDelete(BKSTMT.ExpGenDeleteReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "expgengetfile", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ExpGenGetFileRep ExpGenGetFile(BKSTMT.ExpGenGetFileReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportListRep ReportingReportList(BKSTMT.ReportingReportListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportdata", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportDataRep ReportingReportData(BKSTMT.ReportingReportDataReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "reportingreportforuserlist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.ReportingReportForUserListRep ReportingReportForUserList(BKSTMT.ReportingReportForUserListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationconsolidatednotificationslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationConsolidatedNotificationsListRep OperationConsolidatedNotificationsList(BKSTMT.OperationConsolidatedNotificationsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationconsolidatednotificationshisto", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationConsolidatedNotificationsHistoRep OperationConsolidatedNotificationsHisto(BKSTMT.OperationConsolidatedNotificationsHistoReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationbanknotificationslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationBankNotificationsListRep OperationBankNotificationsList(BKSTMT.OperationBankNotificationsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationbanknotificationshisto", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationBankNotificationsHistoRep OperationBankNotificationsHisto(BKSTMT.OperationBankNotificationsHistoReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationnotificationslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationNotificationsListRep OperationNotificationsList(BKSTMT.OperationNotificationsListReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationnotificationstypes", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationNotificationsTypesRep OperationNotificationsTypes(BKSTMT.OperationNotificationsTypesReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationnotificationshisto", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationNotificationsHistoRep OperationNotificationsHisto(BKSTMT.OperationNotificationsHistoReq p_oReq);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "operationtransactionslist", RequestFormat = WebMessageFormat.Json, ResponseFormat = WebMessageFormat.Json, BodyStyle = WebMessageBodyStyle.Bare)]
        BKSTMT.OperationTransactionsListRep OperationTransactionsList(BKSTMT.OperationTransactionsListReq p_oReq);
    }
}

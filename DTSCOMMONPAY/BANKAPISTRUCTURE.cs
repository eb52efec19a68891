using System.Collections.Generic;

namespace DTSCOMMONPAY.BANKAPISTRUCTURE
{
    // Messages of the bank payment APIs (BBVA Spain, Natixis) and the product's own payment
    // request read by them and by the Trustpair control. Member names are the JSON names.

    #region BBVA ES
    /// <summary>
    /// Token reply of the BBVA ES authorisation server.
    /// </summary>
    public class BBVAES_TOKEN
    {
        public string access_token { get; set; }
    }

    /// <summary>
    /// Reply to a payment initiation: the token and ticket of the signature step.
    /// </summary>
    public class BBVAES_REQUEST
    {
        public BBVAES_REQUEST_DATA data { get; set; }
    }

    public class BBVAES_REQUEST_DATA
    {
        public string token { get; set; }
        public string ticket { get; set; }
    }

    /// <summary>
    /// Reply to a payment validation: the operation created and the result text.
    /// </summary>
    public class BBVAES_RESPONSE
    {
        public BBVAES_RESPONSE_DATA data { get; set; }
        public BBVAES_RESPONSE_RESULT result { get; set; }
    }

    public class BBVAES_RESPONSE_DATA
    {
        public string id { get; set; }
    }

    public class BBVAES_RESPONSE_RESULT
    {
        public string info { get; set; }
    }
    #endregion

    #region NATIXIS
    /// <summary>
    /// Token reply of the Natixis authorisation server.
    /// </summary>
    public class NATIXIS_TOKEN
    {
        public string access_token { get; set; }
    }

    /// <summary>
    /// Validation of a payment: the authorisation code (Base64), the request id and the URL of
    /// the payment request to confirm.
    /// </summary>
    public class NATIXIS_VALIDMESS
    {
        public string code { get; set; }
        public string guid { get; set; }
        public string location { get; set; }
    }
    #endregion

    #region Payment request
    /// <summary>
    /// One payment sent to a bank API.
    /// </summary>
    public class FCS_PAYMENT_REQUEST
    {
        public TRANSACTION transaction { get; set; }
    }

    /// <summary>
    /// The payments of a flow.
    /// </summary>
    public class LIST_FCS_PAYMENT_REQUEST
    {
        public List<TRANSACTION> Transaction { get; set; }
    }

    /// <summary>
    /// A payment: debtor, creditor and transaction data. CreditorAcctType "1" marks an IBAN;
    /// CreditorIdType "002" a DUNS number and "039" a tax number in CreditorId.
    /// </summary>
    public class TRANSACTION
    {
        public string DebtorName { get; set; }
        public string DebtorAddressLine1 { get; set; }
        public string DebtorAddressLine2 { get; set; }
        public string DebtorCountryCode { get; set; }
        public string DebtorAcctId { get; set; }
        public string DebtorAgentBIC { get; set; }
        public string CreditorCode { get; set; }
        public string CreditorName { get; set; }
        public string CreditorAddressLine1 { get; set; }
        public string CreditorAddressLine2 { get; set; }
        public string CreditorCountryCode { get; set; }
        public string CreditorNationalId { get; set; }
        public string CreditorIdType { get; set; }
        public string CreditorId { get; set; }
        public string CreditorAcctType { get; set; }
        public string CreditorAcctId { get; set; }
        public string CreditorAgtBIC { get; set; }
        public string TransactionReference { get; set; }
        public decimal TransactionAmount { get; set; }
        public string TransactionTransfertCurrency { get; set; }
        public string TransactionReason { get; set; }
    }
    #endregion
}

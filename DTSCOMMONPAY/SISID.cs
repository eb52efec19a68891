using System.Collections.Generic;

namespace DTSCOMMONPAY.SISID
{
    // Payment checks of the SIS ID service: the batch sent (audits), the batch reply and the
    // follow-up reply. Member names are the service's JSON names.

    #region Requests
    /// <summary>
    /// A batch of payee checks.
    /// </summary>
    public class LIST_PAYMENT_CHECKS_CREA_REQ
    {
        public string name { get; set; }
        public List<PAYMENT_CHECKS_CREA_REQ> audits { get; set; }
    }

    /// <summary>
    /// One payee check; <c>reference</c> is "POSITION:HPNUM" of the transaction checked.
    /// </summary>
    public class PAYMENT_CHECKS_CREA_REQ
    {
        public string reference { get; set; }
        public PAYMENT_CHECKS_CREA_REQ_COMPANY company { get; set; }
        public PAYMENT_CHECKS_CREA_REQ_ID paymentIdentity { get; set; }
    }

    public class PAYMENT_CHECKS_CREA_REQ_COMPANY
    {
        public string name { get; set; }
        public string countryCode { get; set; }
    }

    /// <summary>
    /// The payee account: an IBAN, or a domestic account number (bban), and the bank's BIC.
    /// </summary>
    public class PAYMENT_CHECKS_CREA_REQ_ID
    {
        public string iban { get; set; }
        public string bban { get; set; }
        public string bic { get; set; }
    }
    #endregion

    #region Replies
    /// <summary>
    /// Reply to a batch: its id and the checks the service refused.
    /// </summary>
    public class LIST_PAYMENT_CHECKS_CREA_REP
    {
        public string id { get; set; }
        public int nbErrorItems { get; set; }
        public List<LIST_PAYMENT_CHECKS_CREA_REP_ERR> errors { get; set; }
    }

    public class LIST_PAYMENT_CHECKS_CREA_REP_ERR
    {
        public string reference { get; set; }
        public string message { get; set; }
    }

    /// <summary>
    /// Follow-up of a batch: one result per check.
    /// </summary>
    public class FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP
    {
        public List<FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP_CONTENT> content { get; set; }
    }

    /// <summary>
    /// Result of one check: the check as sent (<c>input</c>), its status (SUCCEEDED, CANCELLED,
    /// FAILED …), its score and the labels of the reasons, kept as the JSON received.
    /// </summary>
    public class FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP_CONTENT
    {
        public PAYMENT_CHECKS_CREA_REQ input { get; set; }
        public string status { get; set; }
        public double score { get; set; }
        public object reasonLabels { get; set; }
    }
    #endregion
}

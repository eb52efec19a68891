using System.Collections.Generic;

namespace DTSCOMMONPAY.TRUSTPAIR
{
    // Payment checks of the Trustpair service. Member names are the service's JSON names.

    #region Requests
    /// <summary>
    /// A batch of payment checks.
    /// </summary>
    public class LIST_PAYMENT_CHECKS_CREA_REQ
    {
        public List<PAYMENT_CHECKS_CREA_REQ> data { get; set; }
    }

    /// <summary>
    /// One payment check; <c>payment_id</c> identifies the transaction checked. An unset amount
    /// is sent as null.
    /// </summary>
    public class PAYMENT_CHECKS_CREA_REQ
    {
        public string payment_id { get; set; }
        public string supplier_id { get; set; }
        public string company_name { get; set; }
        public string company_country_code { get; set; }
        public string company_registration { get; set; }
        public string duns { get; set; }
        public string tax_number { get; set; }
        public string iban { get; set; }
        public string bank_account_number { get; set; }
        public string bank_account_bic { get; set; }
        public double? amount { get; set; }
        public string currency { get; set; }
    }
    #endregion

    #region Replies
    /// <summary>
    /// Reply to a batch: the checks created and the payments refused.
    /// </summary>
    public class LIST_PAYMENT_CHECKS_CREA_REP
    {
        public List<PAYMENT_CHECKS_CREA_REP> data { get; set; }
        public List<PAYMENT_CHECKS_CREA_ERROR_REP> errors { get; set; }
    }

    /// <summary>
    /// Reply for one payment.
    /// </summary>
    public class UNIT_PAYMENT_CHECKS_CREA_REP
    {
    }

    /// <summary>
    /// One check created.
    /// </summary>
    public class PAYMENT_CHECKS_CREA_REP
    {
        public string id { get; set; }
        public PAYMENT_CHECKS_CREA_REP_ATTRIBUTES attributes { get; set; }
    }

    /// <summary>
    /// State of a check (pending, favorable, unfavorable …) and its reasons by category.
    /// </summary>
    public class PAYMENT_CHECKS_CREA_REP_ATTRIBUTES
    {
        public string payment_id { get; set; }
        public string state { get; set; }
        public PAYMENT_CHECKS_CREA_REP_STATE_REASONS state_reasons { get; set; }
    }

    public class PAYMENT_CHECKS_CREA_REP_STATE_REASONS
    {
        public PAYMENT_CHECKS_CREA_REP_REASONS payment { get; set; }
        public PAYMENT_CHECKS_CREA_REP_REASONS bank_account { get; set; }
        public PAYMENT_CHECKS_CREA_REP_REASONS company { get; set; }
        public PAYMENT_CHECKS_CREA_REP_REASONS correlation { get; set; }
    }

    public class PAYMENT_CHECKS_CREA_REP_REASONS
    {
        public List<string> state_reasons { get; set; }
    }

    /// <summary>
    /// A payment refused: the service's message and the check sent back as <c>payload</c>.
    /// </summary>
    public class PAYMENT_CHECKS_CREA_ERROR_REP
    {
        public string message { get; set; }
        public PAYMENT_CHECKS_CREA_REQ payload { get; set; }
    }
    #endregion
}

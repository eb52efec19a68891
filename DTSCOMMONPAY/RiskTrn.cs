namespace DTSCOMMONPAY
{
    // Elements of the transaction risk rules of the anti-fraud module (DTSAFTRNRISK,
    // DTSAFTRNRISKELMNT, DTSAFTRNRISKDATA). Each member holds the TVARCHAR value stored under the
    // data name of the same name, "" (or "0" for the duplicate criteria) when the element has none.

    /// <summary>
    /// RISKTYPE 0: amount compared with AMOUNT by AMOUNTOPERATOR.
    /// </summary>
    public class RiskTrnAmount
    {
        public string AMOUNT { get; set; }
        public string AMOUNTOPERATOR { get; set; }
        public string CREDBANKCOUNTRY { get; set; }
        public string CURRENCY { get; set; }
        public string DEBTORACCOUNT { get; set; }
        public string DEBTORBANKBIC { get; set; }
        public string DEBTORNAME { get; set; }
    }

    /// <summary>
    /// RISKTYPE 1: currencies; TYPDEF "1" lists the allowed ones.
    /// </summary>
    public class RiskTrnCurrency
    {
        public string TYPDEF { get; set; }
        public string CREDBANKCOUNTRY { get; set; }
        public string CURRENCY { get; set; }
        public string DEBTORACCOUNT { get; set; }
        public string DEBTORBANKBIC { get; set; }
        public string DEBTORNAME { get; set; }
    }

    /// <summary>
    /// RISKTYPE 2: creditor bank countries; TYPDEF "1" lists the allowed ones.
    /// </summary>
    public class RiskTrnCountry
    {
        public string TYPDEF { get; set; }
        public string SAMECREDCOUNTRY { get; set; }
        public string CREDBANKCOUNTRY { get; set; }
        public string DEBTORACCOUNT { get; set; }
        public string DEBTORBANKBIC { get; set; }
        public string DEBTORNAME { get; set; }
    }

    /// <summary>
    /// RISKTYPE 3: duplicate transactions, by the criteria compared and the search horizon.
    /// </summary>
    public class RiskTrnDuplicate
    {
        public string SAMEAMOUNTCURRENCY { get; set; }
        public string SAMECPTCRED { get; set; }
        public string SAMECPTDEB { get; set; }
        public string SAMECREDITOR { get; set; }
        public string SAMEEXECDATE { get; set; }
        public string SEARCHHORIZON { get; set; }
        public string HORIZONPERIODTYPE { get; set; }
        public string HORIZONPERIODNB { get; set; }
        public string AUTHORIZEDUPLICATES { get; set; }
        public string AUTHORIZEDUPLICATESNB { get; set; }
        public string AUTHORIZEDUPLICATESPERIOD { get; set; }
    }
}

using System;

namespace DALLEMEX
{
    /// <summary>
    /// One statement (camt.053, AFB120, MT940...) as the format engine writes it in its JSON
    /// output: Statement[i]{..., Entry[{..., Interest[], Charges[], EntryDetails[{..., Interest[],
    /// Charges[]}]}]}. The importer sets the properties by name and turns them into the columns of
    /// DTSACCTSTMT_STATEMENT (m_GetSqlForStmt), so only plain value types are used here.
    /// </summary>
    public class Statement
    {
        public long StatementId { get; set; }
        public string IBANAccountId { get; set; }
        public string StatementLocalAccountId { get; set; }
        public string StatementAccountOwner { get; set; }
        public string StatementBICAccount { get; set; }
        public long StatementNbrEntry { get; set; }
        public string Format { get; set; }
        public string AccountCurrency { get; set; }
        public DateTime CreationDateTime { get; set; }
        public decimal OpeningBalanceAmount { get; set; }
        public bool OpeningBalanceCreditIndicator { get; set; }
        public DateTime OpeningBalanceDateTime { get; set; }
        public decimal ClosingBalanceAmount { get; set; }
        public bool ClosingBalanceCreditIndicator { get; set; }
        public DateTime ClosingBalanceDateTime { get; set; }
        public decimal ClosingAvailableBalanceAmount { get; set; }
        public bool ClosingAvailableBalanceCreditIndicator { get; set; }
        public DateTime ClosingAvailableBalanceDateTime { get; set; }
        public decimal ForwardAvailableBalanceAmount { get; set; }
        public bool ForwardAvailableBalanceCreditIndicator { get; set; }
        public DateTime ForwardAvailableBalanceDateTime { get; set; }
    }

    /// <summary>
    /// One entry of a statement (DTSACCTSTMT_ENTRY, m_GetSqlForEntry).
    /// </summary>
    public class Entry
    {
        public long StatementEntryId { get; set; }
        public string Reference { get; set; }
        public decimal Amount { get; set; }
        public string Currency { get; set; }
        public bool CreditIndicator { get; set; }
        public bool ReversalIndicator { get; set; }
        public DateTime BookingDateTime { get; set; }
        public DateTime ValueDateTime { get; set; }
        public string AccountServicerReference { get; set; }
        public string PaymentInformationId { get; set; }
        public string AdditionalInformation { get; set; }
        public string AdditionalTransactionInformation { get; set; }
        public string BankTransactionCode { get; set; }
        public string BankTransactionFamilyCode { get; set; }
        public string BankTransactionSubFamilyCode { get; set; }
        public string BankTransactionLocalCode { get; set; }
        public string BankTransactionLocalCodeIssuer { get; set; }
        public string BankTransactionInternalCode { get; set; }
        public string SubjectToFees { get; set; }
        public string NetOfCharges { get; set; }
        public decimal InstructedAmount { get; set; }
        public string InstructedAmountCurrency { get; set; }
        public string InstructedAmountSourceCurrency { get; set; }
        public string InstructedAmountTargetCurrency { get; set; }
        public string InstructedAmountUnitCurrency { get; set; }
        public decimal InstructedAmountExchangeRate { get; set; }
        public string InstructedAmountExchangeContractId { get; set; }
        public DateTime InstructedAmountQuotationDate { get; set; }
        public decimal TransactionAmount { get; set; }
        public string TransactionAmountCurrency { get; set; }
        public string TransactionAmountSourceCurrency { get; set; }
        public string TransactionAmountTargetCurrency { get; set; }
        public decimal TransactionAmountExchangeRate { get; set; }
        public DateTime TransactionAmountQuotationDate { get; set; }
        public decimal CounterValueAmount { get; set; }
        public string CounterValueAmountCurrency { get; set; }
        public string CounterValueAmountSourceCurrency { get; set; }
        public string CounterValueAmountTargetCurrency { get; set; }
        public decimal CounterValueAmountExchangeRate { get; set; }
        public DateTime CounterValueAmountQuotationDate { get; set; }
    }

    /// <summary>
    /// One transaction detail of a statement entry (DTSACCTSTMT_ENTRYDETAILS, m_GetSqlForEntryDetails).
    /// </summary>
    public class EntryDetails
    {
        public string MessageIdentification { get; set; }
        public string PaymentInformationIdentification { get; set; }
        public string AccountServiceReference { get; set; }
        public string InstructionId { get; set; }
        public string EndToEndId { get; set; }
        public string TransactionId { get; set; }
        public string MandateId { get; set; }
        public string CheckNumber { get; set; }
        public string BankTransactionCode { get; set; }
        public string BankTransactionFamilyCode { get; set; }
        public string BankTransactionSubFamilyCode { get; set; }
        public string BankTransactionLocalCode { get; set; }
        public string BankTransactionLocalCodeIssuer { get; set; }
        public string BankTransactionInternalCode { get; set; }
        public decimal InstructedAmount { get; set; }
        public string InstructedAmountCurrency { get; set; }
        public string InstructedAmountSourceCurrency { get; set; }
        public string InstructedAmountTargetCurrency { get; set; }
        public string InstructedAmountUnitCurrency { get; set; }
        public decimal InstructedAmountExchangeRate { get; set; }
        public string InstructedAmountExchangeContractId { get; set; }
        public DateTime InstructedAmountQuotationDate { get; set; }
        public decimal TransactionAmount { get; set; }
        public string TransactionAmountCurrency { get; set; }
        public string TransactionAmountSourceCurrency { get; set; }
        public string TransactionAmountTargetCurrency { get; set; }
        public string TransactionAmountUnitCurrency { get; set; }
        public decimal TransactionAmountExchangeRate { get; set; }
        public string TransactionAmountExchangeContractId { get; set; }
        public DateTime TransactionAmountQuotationDate { get; set; }
        public decimal CounterValueAmount { get; set; }
        public string CounterValueAmountCurrency { get; set; }
        public string CounterValueAmountSourceCurrency { get; set; }
        public string CounterValueAmountTargetCurrency { get; set; }
        public string CounterValueAmountUnitCurrency { get; set; }
        public decimal CounterValueAmountExchangeRate { get; set; }
        public string CounterValueAmountExchangeContractId { get; set; }
        public DateTime CounterValueAmountQuotationDate { get; set; }
        public string NetOfCharges { get; set; }
        public DateTime AvailabilityDate { get; set; }
        public long AvailabilityNbOfDays { get; set; }
        public string DebtorName { get; set; }
        public string DebtorAddress { get; set; }
        public string DebtorId { get; set; }
        public string DebtorCode { get; set; }
        public string DebtorAccount { get; set; }
        public string DebtorAccountId { get; set; }
        public string UltimateDebtorName { get; set; }
        public string UltimateDebtorAddress { get; set; }
        public string UltimateDebtorId { get; set; }
        public string UltimateDebtorCode { get; set; }
        public string CreditorName { get; set; }
        public string CreditorAddress { get; set; }
        public string CreditorId { get; set; }
        public string CreditorCode { get; set; }
        public string CreditorAccount { get; set; }
        public string CreditorAccountId { get; set; }
        public string UltimateCreditorName { get; set; }
        public string UltimateCreditorAddress { get; set; }
        public string UltimateCreditorAnyBIC { get; set; }
        public string UltimateCreditorId { get; set; }
        public string UltimateCreditorCode { get; set; }
        public string PurposeCode { get; set; }
        public string RemittanceInformation { get; set; }
        public string RemittanceInformationRef { get; set; }
        public DateTime InterbankSettlementDate { get; set; }
        public decimal TaxBaseAmount { get; set; }
        public string TaxBaseCurrency { get; set; }
        public decimal TaxTotalAmount { get; set; }
        public string TaxTotalCurrency { get; set; }
        public string ReturnInformationCode { get; set; }
        public string ReturnInformationAnyBIC { get; set; }
        public string ReturnInformationReasonCode { get; set; }
        public string NatureOfThePayment { get; set; }
        public decimal DecimalExchangeRate { get; set; }
        public decimal ExchangeRate { get; set; }
        public string SequenceOfPresentation { get; set; }
    }

    /// <summary>
    /// Charges of a statement entry (DTSACCTSTMT_E_CHRGS).
    /// </summary>
    public class EntryCharges
    {
        public decimal TotalChargesAndTaxAmount { get; set; }
        public string TotalChargesAndTaxCurrency { get; set; }
        public string ChargesType { get; set; }
        public decimal ChargesAmount { get; set; }
        public string ChargesCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public decimal ChargesRate { get; set; }
        public string ChargesBearer { get; set; }
        public string TaxId { get; set; }
        public decimal TaxRate { get; set; }
        public decimal TaxAmount { get; set; }
        public string TaxCurrency { get; set; }
    }

    /// <summary>
    /// Interest of a statement entry (DTSACCTSTMT_E_INTEREST).
    /// </summary>
    public class EntryInterest
    {
        public decimal InterestAmount { get; set; }
        public string InterestCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public string InterestType { get; set; }
    }

    /// <summary>
    /// Charges of a statement entry detail (DTSACCTSTMT_ED_CHRGS).
    /// </summary>
    public class EntryDetailsCharges
    {
        public decimal TotalChargesAndTaxAmount { get; set; }
        public string TotalChargesAndTaxCurrency { get; set; }
        public string ChargesType { get; set; }
        public decimal ChargesAmount { get; set; }
        public string ChargesCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public decimal ChargesRate { get; set; }
        public string ChargesBearer { get; set; }
        public string TaxId { get; set; }
        public decimal TaxRate { get; set; }
        public decimal TaxAmount { get; set; }
        public string TaxCurrency { get; set; }
    }

    /// <summary>
    /// Interest of a statement entry detail (DTSACCTSTMT_ED_INTEREST).
    /// </summary>
    public class EntryDetailsInterest
    {
        public decimal InterestAmount { get; set; }
        public string InterestCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public string InterestType { get; set; }
    }

    /// <summary>
    /// One transaction detail of an intraday report entry (DTSACCTRPT_ENTRYDETAILS,
    /// m_FormatSqlEntryDetailsRptColName).
    /// </summary>
    public class EntryDetailsRpt
    {
        public string MessageIdentification { get; set; }
        public string PaymentInformationIdentification { get; set; }
        public string AccountServiceReference { get; set; }
        public string InstructionId { get; set; }
        public string EndToEndId { get; set; }
        public string TransactionId { get; set; }
        public string MandateId { get; set; }
        public string CheckNumber { get; set; }
        public decimal InstructedAmount { get; set; }
        public string InstructedAmountCurrency { get; set; }
        public string InstructedAmountSourceCurrency { get; set; }
        public string InstructedAmountTargetCurrency { get; set; }
        public string InstructedAmountUnitCurrency { get; set; }
        public decimal InstructedAmountExchangeRate { get; set; }
        public string InstructedAmountExchangeContractId { get; set; }
        public DateTime InstructedAmountQuotationDate { get; set; }
        public decimal TransactionAmount { get; set; }
        public string TransactionAmountCurrency { get; set; }
        public string TransactionAmountSourceCurrency { get; set; }
        public string TransactionAmountTargetCurrency { get; set; }
        public string TransactionAmountUnitCurrency { get; set; }
        public decimal TransactionAmountExchangeRate { get; set; }
        public string TransactionAmountExchangeContractId { get; set; }
        public DateTime TransactionAmountQuotationDate { get; set; }
        public decimal CounterValueAmount { get; set; }
        public string CounterValueAmountCurrency { get; set; }
        public string CounterValueAmountSourceCurrency { get; set; }
        public string CounterValueAmountTargetCurrency { get; set; }
        public string CounterValueAmountUnitCurrency { get; set; }
        public decimal CounterValueAmountExchangeRate { get; set; }
        public string CounterValueAmountExchangeContractId { get; set; }
        public DateTime CounterValueAmountQuotationDate { get; set; }
        public DateTime AvailabilityDate { get; set; }
        public long AvailabilityNbOfDays { get; set; }
        public string BTCDomainCode { get; set; }
        public string BTCFamilyCode { get; set; }
        public string BTCSubFamilyCode { get; set; }
        public string BTCLocalCode { get; set; }
        public string BTCLocalCodeIssuer { get; set; }
        public string BTCInternalCode { get; set; }
        public string InitiatingPartyName { get; set; }
        public string InitiatingPartyAddress { get; set; }
        public string InitiatingPartyCountry { get; set; }
        public string InitiatingPartyId { get; set; }
        public string DebtorName { get; set; }
        public string DebtorAddress { get; set; }
        public string DebtorCountry { get; set; }
        public string DebtorId { get; set; }
        public string DebtorAccount { get; set; }
        public string DebtorAccountCurrency { get; set; }
        public string CorrectedDebtorAccount { get; set; }
        public string UltimateDebtorName { get; set; }
        public string UltimateDebtorAddress { get; set; }
        public string UltimateDebtorCountry { get; set; }
        public string UltimateDebtorId { get; set; }
        public string CreditorName { get; set; }
        public string ShortCreditorName { get; set; }
        public string CreditorAddress { get; set; }
        public string CreditorCountry { get; set; }
        public string CreditorId { get; set; }
        public string CreditorAccount { get; set; }
        public string CreditorAccountCurrency { get; set; }
        public string CorrectedCreditorAccount { get; set; }
        public string UltimateCreditorName { get; set; }
        public string UltimateCreditorAddress { get; set; }
        public string UltimateCreditorCountry { get; set; }
        public string UltimateCreditorId { get; set; }
        public string DebtorAgentBIC { get; set; }
        public string CreditorAgentBIC { get; set; }
        public string PurposeCode { get; set; }
        public string RemittanceId { get; set; }
        public string UnstructuredRemittanceInformation { get; set; }
        public string StructuredRemittanceInformationCode { get; set; }
        public string StructuredRemittanceInformationRef { get; set; }
        public DateTime InterbankSettlementDate { get; set; }
        public decimal TaxBaseAmount { get; set; }
        public string TaxBaseCurrency { get; set; }
        public decimal TaxTotalAmount { get; set; }
        public string TaxTotalCurrency { get; set; }
        public string ReturnInformationOriginatorName { get; set; }
        public string ReturnInformationOriginatorId { get; set; }
        public string ReturnInformationReasonCode { get; set; }
        public string ReturnInformationReasonCode2 { get; set; }
        public string ReturnInformationAdditionalInformation { get; set; }
        public string AdditionalTransactionInformation { get; set; }
    }
}

/*
 * Declares flat property bags for status, notification and report data: account headers, balances,
 * booked entries with their amounts, exchange details, charges and interest, and per-transaction
 * status lines. Every member is an auto-property with no logic, and every property is a string,
 * number, bool or DateTime, so no object here holds another. Grouping entries or balances under a
 * report or notification is not stored on these types beyond id fields such as ReportId and
 * ReportEntryId. Value-type members cannot be null, so an unset value reads as 0, false or
 * DateTime.MinValue. Only three counts defaulting to -1 and Report.CreationDateTime differ from
 * their type defaults.
 */
using System;
using Newtonsoft.Json;
using System.Dynamic;
using System.Xml.Serialization;
using System.Runtime.ExceptionServices;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
    }

    /// <summary>
    /// Holds one message-level status record: the message's own identifiers and BIC codes, the
    /// identifiers and transaction count of the message it refers to, and a group status with
    /// reason details. OriginatorName, OriginatorId, ReasonCode and AdditionalInformation recur
    /// with the same names and types on RemittanceSts and RemittanceTrnSts. The three classes share
    /// no base type, so code filling those four members must be written against each type
    /// separately.
    /// </summary>
    public class MessageSts
    {
        /// <summary>
        /// Defaults to 0, unlike OriginalNumberOfTransactions below, so an unassigned value cannot
        /// be told from an assigned 0.
        /// </summary>
        public long MsgNbrEntry { get; set; }
        public string MessageBIC { get; set; }
        public string MessageIdentification { get; set; }
        /// <summary>
        /// Non-nullable, so a message without a creation time reads as DateTime.MinValue; a check
        /// for a missing value must compare against that, not null.
        /// </summary>
        public DateTime CreationDateTime { get; set; }
        public string InitiatingPartyBIC { get; set; }
        public string InitiatingPartyOtherId { get; set; }
        public string CreditorAgentBIC { get; set; }
        public string DebtorAgentBIC { get; set; }
        public string OriginalMessageIdentification { get; set; }
        public string OriginalMessageNameIdentification { get; set; }
        /// <summary>
        /// Starts at -1 instead of 0, so an instance whose count was never assigned can be told
        /// from one given zero transactions, as long as -1 is never written as a real count. For
        /// example, a new MessageSts reads -1 here, and after assigning 0 it reads 0.
        /// </summary>
        public long OriginalNumberOfTransactions { get; set; } = -1;
        public string GroupStatus { get; set; }
        public string OriginatorName { get; set; }
        public string OriginatorId { get; set; }
        public string ReasonCode { get; set; }
        public string AdditionalInformation { get; set; }
    }

    /// <summary>
    /// Holds status for one payment-information block: the original block id, its transaction count
    /// and control sum, a status string with reason details, and the account, currencies and
    /// execution date it applies to.
    /// </summary>
    public class RemittanceSts
    {
        public string OriginalPaymentInformationIdentification { get; set; }
        /// <summary>
        /// Uses the same -1 sentinel as MessageSts.OriginalNumberOfTransactions. OriginalControlSum
        /// beside it has no sentinel, so an unset sum and a sum of 0 both read 0.
        /// </summary>
        public long OriginalNumberOfTransactions { get; set; } = -1;
        public decimal OriginalControlSum { get; set; }
        public string PaymentInformationStatus { get; set; }
        public string OriginatorName { get; set; }
        public string OriginatorId { get; set; }
        public string ReasonCode { get; set; }
        public string AdditionalInformation { get; set; }
        public string IBAN { get; set; }
        public string AccountCurrency { get; set; }
        public string AccountOwner { get; set; }
        public string Ultimate { get; set; }
        public string PaymentCurrency { get; set; }
        public DateTime ExecutionDate { get; set; }
    }

    /// <summary>
    /// Holds one count, status and control-sum triple. Nothing in this class ties it to a
    /// particular RemittanceSts, so the owning block has to be tracked by whoever holds the object.
    /// </summary>
    public class RemittanceNbrSts
    {
        /// <summary>
        /// The -1 default marks an unassigned count. DetailedControlSum below has no such default,
        /// so 0 there can mean either unset or a true zero total.
        /// </summary>
        public long DetailedNumberOfTransactions { get; set; } = -1;
        public string DetailedStatus { get; set; }
        public decimal DetailedControlSum { get; set; }
    }

    /// <summary>
    /// Holds status for a single transaction together with its original details: amounts and
    /// currencies, requested dates, mandate data, original and current debtor and creditor parties,
    /// and remittance text. Unlike the two status classes above, it has no -1 count. Its only
    /// identifiers are the status, instruction, end-to-end and UETR strings.
    /// </summary>
    public class RemittanceTrnSts
    {
        public string StatusIdentification { get; set; }
        public string OriginalInstructionId { get; set; }
        public string OriginalEndToEndId { get; set; }
        public string OriginalUETR { get; set; }
        public string TransactionStatus { get; set; }
        public string OriginatorName { get; set; }
        public string OriginatorId { get; set; }
        public string ReasonCode { get; set; }
        public string AdditionalInformation { get; set; }
        public string AccountServicerReference { get; set; }
        /// <summary>
        /// The decimal carries no currency of its own, so any conversion or comparison must read
        /// OriginalTrnInstructedAmountCurrency alongside it.
        /// </summary>
        public decimal OriginalTrnInstructedAmount { get; set; }
        public string OriginalTrnInstructedAmountCurrency { get; set; }
        public decimal OriginalTrnEquivalentAmount { get; set; }
        public string OriginalTransactionEquivalentAmountCurrency { get; set; }
        public string OriginalTrnCurrencyOfTransfer { get; set; }
        /// <summary>
        /// Collection and execution dates are separate non-nullable members. A record that has only
        /// one of them leaves the other at DateTime.MinValue rather than null.
        /// </summary>
        public DateTime OriginalTrnReqCollectionDate { get; set; }
        public DateTime OriginalTransactionReqExecutionDate { get; set; }
        public string CreditorSchemeIdentification { get; set; }
        public string InstructionPriority { get; set; }
        public string SequenceType { get; set; }
        public string CategoryPurpose { get; set; }
        public string PaymentMethod { get; set; }
        public string MandateIdentification { get; set; }
        public DateTime MandateDateofSignature { get; set; }
        public DateTime MandateFirstCollectionDate { get; set; }
        public DateTime MandateFinalCollectionDate { get; set; }
        public string MandateFrequency { get; set; }
        /// <summary>
        /// A plain bool, so false is both the default and an explicit no. An absent indicator
        /// cannot be distinguished from a negative one.
        /// </summary>
        public bool MandateAmendmentIndicator { get; set; }
        public string OriginalMandateIdentification { get; set; }
        public string OriginalCreditorSchemeIdentification { get; set; }
        public string OriginalCreditorAgentBIC { get; set; }
        /// <summary>
        /// The OriginalDebtor* members and the unprefixed Debtor* members below are separate
        /// strings that nothing keeps equal, so code comparing the two party sets must read both.
        /// </summary>
        public string OriginalDebtorName { get; set; }
        public string OriginalDebtorIBAN { get; set; }
        public string OriginalDebtorAgentBIC { get; set; }
        public DateTime OriginalFinalCollectionDate { get; set; }
        public string OriginalFrequency { get; set; }
        public string RemittanceInformationUnstructured { get; set; }
        public string RemittanceInformationStructured { get; set; }
        public string UltimateDebtorName { get; set; }
        public string DebtorName { get; set; }
        public string DebtorIBAN { get; set; }
        public string DebtorAgentBIC { get; set; }
        public string UltimateCreditorName { get; set; }
        public string CreditorName { get; set; }
        public string CreditorIBAN { get; set; }
        public string CreditorAgentBIC { get; set; }
    }

    /// <summary>
    /// Holds one interest line. Its four members match EntryDetailsInterestNtf, EntryInterestRpt
    /// and EntryDetailsInterestRpt by name and type, but the four classes are unrelated types.
    /// Moving a value between them therefore needs a member-by-member copy or a mapper that matches
    /// by name.
    /// </summary>
    public class EntryInterestNtf
    {
        public decimal InterestAmount { get; set; }
        public string InterestCurrency { get; set; }
        /// <summary>
        /// A single bool, so there are only two states and false is also the unset value. This
        /// class does not say which state means credit.
        /// </summary>
        public bool CreditDebitIndicator { get; set; }
        public string InterestType { get; set; }
    }

    /// <summary>
    /// Same shape as EntryInterestNtf. Being a separate type, it cannot be placed in a collection
    /// typed for that class, so the two kinds of interest line stay apart.
    /// </summary>
    public class EntryDetailsInterestNtf
    {
        public decimal InterestAmount { get; set; }
        public string InterestCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public string InterestType { get; set; }
    }

    /// <summary>
    /// Holds one charges line with its tax parts: a total, a charge type, amount, rate and bearer,
    /// and a tax id, rate and amount, each amount paired with its own currency string. The same
    /// twelve members appear on EntryDetailsChargesNtf, EntryChargesRpt and EntryDetailsChargesRpt.
    /// </summary>
    public class EntryChargesNtf
    {
        /// <summary>
        /// The total is stored as given, not computed from ChargesAmount and TaxAmount, so nothing
        /// here keeps it equal to their sum. For example, ChargesAmount 2.00 and TaxAmount 0.40
        /// leave TotalChargesAndTaxAmount at 0 until 2.40 is assigned explicitly.
        /// </summary>
        public decimal TotalChargesAndTaxAmount { get; set; }
        public string TotalChargesAndTaxCurrency { get; set; }
        public string ChargesType { get; set; }
        public decimal ChargesAmount { get; set; }
        public string ChargesCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        /// <summary>
        /// Rates share the decimal type with amounts, and no scale or percent convention is
        /// enforced here. A rate of 0 may also mean the rate was never set.
        /// </summary>
        public decimal ChargesRate { get; set; }
        public string ChargesBearer { get; set; }
        public string TaxId { get; set; }
        public decimal TaxRate { get; set; }
        public decimal TaxAmount { get; set; }
        public string TaxCurrency { get; set; }
    }

    /// <summary>
    /// Detail-level counterpart of EntryChargesNtf with identical members; its total is likewise
    /// stored, not summed.
    /// </summary>
    public class EntryDetailsChargesNtf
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
    /// Holds one transaction detail: references, check and instruction data, three amount groups
    /// with exchange details, availability, parties with names, addresses, countries, ids and
    /// accounts, agent BICs, remittance text, tax totals and return information. Like the rest of
    /// the classes it is flat. Each party is spread over separate strings rather than held in a
    /// nested object.
    /// </summary>
    public class EntryDetailsNtf
    {
        public string MessageIdentification { get; set; }         
        public string PaymentInformationIdentification { get; set; }
        public string AccountServicerReference { get; set; }
        public string InstructionId { get; set; }
        public string EndToEndId { get; set; }
        public string TransactionId { get; set; }
        public string MandateId { get; set; }
        public string CheckNumber { get; set; }
        public string CMC7Z3 { get; set; }
        public string CMC7Z2 { get; set; }
        /// <summary>
        /// Stored as a string, unlike the DateTime dates in this class, so it keeps whatever text
        /// it was given. Sorting or comparing it as a date needs parsing first.
        /// </summary>
        public string TeleReglementValidationDate { get; set; }
        public string TeleReglementCPOP { get; set; }
        public string TeleReglementAdhesion { get; set; }
        public string TeleReglementIndBalpaiements { get; set; }
        public string TeleReglementbankcenter { get; set; }
        /// <summary>
        /// Each amount group here (Instructed, Transaction, CounterValue) has the amount, its
        /// currency, source, target and unit currencies, an exchange rate, a contract id and a
        /// quotation date. No group is derived from another. For example, an instructed 100 at rate
        /// 1.1 still leaves TransactionAmount at 0 until it is set.
        /// </summary>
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
        public decimal CounterValueAmount { get; set  ; }
        public string CounterValueAmountCurrency { get; set; }
        public string CounterValueAmountSourceCurrency { get; set; }
        public string CounterValueAmountTargetCurrency { get; set; }
        public string CounterValueAmountUnitCurrency { get; set; }
        public decimal CounterValueAmountExchangeRate { get; set; }
        public string CounterValueAmountExchangeContractId { get; set; }
        public DateTime CounterValueAmountQuotationDate { get; set; }
        /// <summary>
        /// Availability can be held as a date, a day count or both, and the two are not linked.
        /// Setting AvailabilityNbOfDays to 2 leaves AvailabilityDate at DateTime.MinValue.
        /// </summary>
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
        /// <summary>
        /// The corrected account sits beside DebtorAccount instead of replacing it, so both values
        /// remain readable.
        /// </summary>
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
        public DateTime ReturnInformationTransactionInitialDate { get; set; }
        /// <summary>
        /// Nextremittancedate and Nbremittances are independent. Nbremittances defaults to 0, not
        /// -1 as the counts on the status classes do.
        /// </summary>
        public DateTime Nextremittancedate { get; set; }
        public long Nbremittances { get; set; }
        public string AdditionalTransactionInformation { get; set; }
    }

    /// <summary>
    /// Holds one booked entry: amount with currency, status, credit and reversal flags, booking and
    /// value dates, bank transaction codes, and the three amount groups. It also carries entry,
    /// creation and due dates with acceptation, drawer and drawee references that EntryRpt does not
    /// declare.
    /// </summary>
    public class EntryNtf
    {
        public long NotificationEntryId { get; set; }
        public string Reference { get; set; }
        /// <summary>
        /// Amount and CreditIndicator are separate members, so code computing a signed total must
        /// combine them itself; nothing here applies ReversalIndicator either.
        /// </summary>
        public decimal Amount { get; set; }
        public string Currency { get; set; }
        public bool CreditIndicator { get; set; }
        public string Status { get; set; }
        public bool ReversalIndicator { get; set; }
        public DateTime BookingDateTime { get; set; }
        public DateTime ValueDateTime { get; set; }
        public string AccountServicerReference { get; set; }
        public string PaymentInformationId { get; set; }
        public string BTCDomainCode { get; set; }
        public string BTCFamilyCode { get; set; }
        public string BTCSubFamilyCode { get; set; }
        public string BTCLocalCode { get; set; }
        public string BTCLocalCodeIssuer { get; set; }
        public string BTCInternalCode { get; set; }
        public decimal InstructedAmount { get; set; }
        public string InstructedAmountCurrency { get; set; }
        public string InstructedAmountSourceCurrency { get; set; }
        public string InstructedAmountTargetCurrency { get; set; }
        public string InstructedAmountUnitCurrency { get; set; }
        public decimal InstructedAmountExchangeRate { get; set; }
        public string InstructedAmountExchangeContractId { get; set; }
        public DateTime InstructedAmountQuotationDate { get; set; }  
        /// <summary>
        /// The Transaction and CounterValue groups here lack the unit currency and exchange
        /// contract id that EntryDetailsNtf has. Copying a detail into an entry drops those two
        /// members for both groups.
        /// </summary>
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
        /// <summary>
        /// No attribute overrides any member name in this file. A name-based serializer such as
        /// Json.NET or XmlSerializer would therefore use these names exactly as spelled, and
        /// renaming a property changes the name it reads and writes.
        /// </summary>
        public string AdditionnalEntryInformation { get; set; }
        public DateTime PortfolioEntryDate { get; set; }
        public string EntryCode { get; set; }
        public string Acceptation { get; set; }
        public string DrawerReference { get; set; }
        public string DraweeReference { get; set; }
        public DateTime CreationDate { get; set; }
        public DateTime DueDate { get; set; }
        public string ShortLabelDomiciliation { get; set; }
    }

    /// <summary>
    /// Holds the header of one notification: owner and account identifiers, source identifiers,
    /// creation time and covered period, account servicer and name, and credit and debit totals. It
    /// has no collection of EntryNtf, so the link to its entries is not stored on this class.
    /// </summary>
    public class Notification
    {
        public string NtfAccountOwner { get; set; }
        public string NtfBICAccount { get; set; }
        public long NtfNbrEntry { get; set; }
        public string NtfLocalAccountId { get; set; }
        /// <summary>
        /// A string here but a long on Report, so code handling both headers cannot share one
        /// SourcePosition type. Copying between them needs a parse or format step.
        /// </summary>
        public string SourcePosition { get; set; }
        public long NotificationId { get; set; }
        public string SourceNotificationId { get; set; }
        public DateTime CreationDateTime { get; set; }
        /// <summary>
        /// FromDateTime and ToDateTime are not checked against each other, so a range with From
        /// after To is accepted as it is.
        /// </summary>
        public DateTime FromDateTime { get; set; }
        public DateTime ToDateTime { get; set; }
        public string IBANAccountId { get; set; }
        public string AccountId { get; set; }
        public string BranchId { get; set; }
        public string BankId { get; set; }
        public string AccountCurrency { get; set; }
        public string AccountServicerBICFI { get; set; }
        public string AccountName { get; set; }
        public string AccountOwner { get; set; }
        /// <summary>
        /// Counts and sums are stored values, not computed from entries. Three credits of 10, 20
        /// and 5 show as NbOfCreditEntries 3 and SumOfCreditEntries 35 only if those values are
        /// assigned.
        /// </summary>
        public long NbOfCreditEntries { get; set; }
        public decimal SumOfCreditEntries { get; set; }
        public long NbOfDebitEntries { get; set; }
        public decimal SumOfDebitEntries { get; set; }
    }

    /// <summary>
    /// Same four members as the interest classes above, kept as a separate type.
    /// </summary>
    public class EntryInterestRpt
    {
        public decimal InterestAmount { get; set; }
        public string InterestCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public string InterestType { get; set; }
    }

    /// <summary>
    /// Detail-level counterpart of EntryInterestRpt with identical members.
    /// </summary>
    public class EntryDetailsInterestRpt
    {
        public decimal InterestAmount { get; set; }
        public string InterestCurrency { get; set; }
        public bool CreditDebitIndicator { get; set; }
        public string InterestType { get; set; }
    }

    /// <summary>
    /// Same twelve members as EntryChargesNtf. TotalChargesAndTaxAmount is likewise a stored value,
    /// not a sum.
    /// </summary>
    public class EntryChargesRpt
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
    /// Detail-level counterpart of EntryChargesRpt with identical members.
    /// </summary>
    public class EntryDetailsChargesRpt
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
    /// Holds the header of one report: account and related-account identity, statement and sequence
    /// numbers, covered period and creation time, entry totals split into all, net, credit and
    /// debit, and free-text information. Like Notification, it stores no balances or entries.
    /// Balance and EntryRpt have no field pointing back to a report.
    /// </summary>
    public class Report
    {
        public string ReportLocalAccountId { get; set; }
        public string ReportAccountOwner { get; set; }
        public string ReportBICAccount { get; set; }
        public long ReportNbrEntry { get; set; }
        public long SourcePosition { get; set; }
        public long ReportId { get; set; }
        public string SourceReportId { get; set; }
        /// <summary>
        /// Statement and sequence numbers are strings, so leading zeros survive and numeric
        /// ordering needs parsing. For example, "9" sorts after "10" under ordinal string
        /// comparison.
        /// </summary>
        public string ElectronicStatementNumber { get; set; }
        public string ElectronicSequenceNumber { get; set; }
        public string LegalSequenceNumber { get; set; }
        public DateTime FromDateTime { get; set; }
        public DateTime ToDateTime { get; set; }
        /// <summary>
        /// Initialised to local time at construction rather than DateTime.MinValue, so each new
        /// Report starts with a creation time. A deserializer that constructs first and then
        /// assigns only the members present, as Json.NET does by default, leaves this construction
        /// time in place when the input has no creation time.
        /// </summary>
        public DateTime CreationDateTime { get; set; } = DateTime.Now;
        public string IBANAccountId { get; set; }
        public string AccountId { get; set; }
        public string AccountType { get; set; }
        public string AccountCurrency { get; set; }
        public string AccountOwner { get; set; }
        public string AccountOwnerId { get; set; }
        public string AccountServicerBICFI { get; set; }
        public string AccountName { get; set; }
        public string IBANRelatedAccountId { get; set; }
        public string RelatedAccountId { get; set; }
        public string RelatedAccountType { get; set; }
        public string RelatedAccountCurrency { get; set; }
        public string RelatedAccountName { get; set; }
        /// <summary>
        /// None of these totals is computed from the credit and debit members below. Setting 2
        /// credits and 1 debit leaves NbOfEntries at 0 until it is set to 3.
        /// </summary>
        public long NbOfEntries { get; set; }
        public decimal SumOfEntries { get; set; }
        public decimal TotalNetEntries { get; set; }
        public string TotalNetEntriesCurrency { get; set; }
        public bool TotalNetEntriesCreditIndicator { get; set; }
        public long NbOfCreditEntries { get; set; }
        public decimal SumOfCreditEntries { get; set; }
        public long NbOfDebitEntries { get; set; }
        public decimal SumOfDebitEntries { get; set; }
        public string AdditionnalInformation { get; set; }
    }

    /// <summary>
    /// Holds one balance: a type string, an amount with currency, a credit flag and a timestamp. It
    /// has no account or report id, so the report or account a Balance belongs to is not recorded
    /// on the object.
    /// </summary>
    public class Balance
    {
        public string BalanceType { get; set; }
        /// <summary>
        /// Amount and credit flag are separate members, and no rule here relates the sign of
        /// BalanceAmount to BalanceCreditIndicator.
        /// </summary>
        public decimal BalanceAmount { get; set; }
        public string BalanceCurrency { get; set; }
        public bool BalanceCreditIndicator { get; set; }
        public DateTime BalanceDatetime { get; set; }
    }

    /// <summary>
    /// Holds one booked entry of a report. It mirrors EntryNtf for amounts, dates, flags and the
    /// three amount groups, but it declares no BTCLocalCodeIssuer and none of EntryNtf's members
    /// from PortfolioEntryDate through ShortLabelDomiciliation. Copying an EntryNtf into an
    /// EntryRpt therefore drops those values.
    /// </summary>
    public class EntryRpt
    {
        public long ReportEntryId { get; set; }
        public string Reference { get; set; }
        public decimal Amount { get; set; }
        public string Currency { get; set; }
        public bool CreditIndicator { get; set; }
        public bool ReversalIndicator { get; set; }
        public string Status { get; set; }
        public DateTime BookingDateTime { get; set; }
        public DateTime ValueDateTime { get; set; }
        public string AccountServicerReference { get; set; }
        public string BTCDomainCode { get; set; }
        public string BTCFamilyCode { get; set; }
        public string BTCSubFamilyCode { get; set; }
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
        public string AdditionnalEntryInformation { get; set; }
        public string BTCInternalCode { get; set; }
        public string BTCLocalCode { get; set; }
        /// <summary>
        /// Matches EntryNtf.PaymentInformationId by name and type, so a name-based mapper carries
        /// it across even though it is declared in a different place here.
        /// </summary>
        public string PaymentInformationId { get; set; } 
    }
}

// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the works
// DTS/XML_CAMT053/CAMT053_2_NEXTBKMVT, DTS/XML_CAMT054/CAMT054_2_NEXTBKMVT and DTS/XMLB2C/PAIN002_2_NEXTBKMVT, which
// turn a bank's ISO 20022 XML file into the JSON that DALLEMEX's importer reads (IMPSTMT.JsonToDatabaseStatement, .JsonToDatabaseNotification, .JsonToDatabaseStatus): one output
// "<output>.0", "<output>.1", … per statement (Stmt), notification (Ntfctn) or status message (CstmrPmtStsRpt) of the
// input, holding {"Statement":[{…, "Entry":[{…, "Charges":[…], "Interest":[…], "EntryDetails":[…]}]}]},
// {"Notification":[{…, "Entry":[…]}]} or {"Message":[{…, "OriginalPaymentInformationAndStatus":[{…,
// "NumberOfTransactionsPerStatus":[…], "TransactionInformationAndStatus":[…]}]}]}. The names are those of the
// importer's classes (Statement, Entry, EntryDetails, EntryCharges, EntryInterest, Notification, EntryNtf,
// EntryDetailsNtf, MessageSts, RemittanceSts, RemittanceNbrSts, RemittanceTrnSts); an element absent from the file
// gives no property. Elements are matched by local name, whatever the version of the message.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using Newtonsoft.Json;

namespace CFFMTMODLib
{
    internal static class IsoXmlToJson
    {
        #region Layouts
        // A level: JSON array name, path of its elements from the level above, properties, sub-levels.
        // A property: name, kind, path. Kinds: S text, N decimal, L integer, D date-time, B credit (CRDT) / true.
        // Paths: steps by local name, "@Ccy" an attribute, "Bal[Tp/CdOrPrtry/Cd=CLBD]" a step with a condition,
        // "a|b" the first found; "#SEQ" the rank of the element (from 1), "#COUNT:Ntry" the number of such children,
        // "#BBAN:path" the IBAN less its country and check digits, "#CAT:p1,p2,p3" the texts joined, "=X" the text X.
        private class FmtLevel
        {
            public string Name;
            public string Path;
            public string[][] Props;
            public FmtLevel[] Levels;
        }

        private const string _BIC_ = "FinInstnId/BIC|FinInstnId/BICFI";
        private const string _BTC_ = "#CAT:BkTxCd/Domn/Cd,BkTxCd/Domn/Fmly/Cd,BkTxCd/Domn/Fmly/SubFmlyCd";

        private static string[][] m_Amounts(string p_strPath)
        {
            return new string[][]
            {
                new[] { "InstructedAmount", "N", p_strPath + "/InstdAmt/Amt" },
                new[] { "InstructedAmountCurrency", "S", p_strPath + "/InstdAmt/Amt/@Ccy" },
                new[] { "InstructedAmountSourceCurrency", "S", p_strPath + "/InstdAmt/CcyXchg/SrcCcy" },
                new[] { "InstructedAmountTargetCurrency", "S", p_strPath + "/InstdAmt/CcyXchg/TrgtCcy" },
                new[] { "InstructedAmountExchangeRate", "N", p_strPath + "/InstdAmt/CcyXchg/XchgRate" },
                new[] { "TransactionAmount", "N", p_strPath + "/TxAmt/Amt" },
                new[] { "TransactionAmountCurrency", "S", p_strPath + "/TxAmt/Amt/@Ccy" },
                new[] { "TransactionAmountSourceCurrency", "S", p_strPath + "/TxAmt/CcyXchg/SrcCcy" },
                new[] { "TransactionAmountTargetCurrency", "S", p_strPath + "/TxAmt/CcyXchg/TrgtCcy" },
                new[] { "TransactionAmountExchangeRate", "N", p_strPath + "/TxAmt/CcyXchg/XchgRate" },
                new[] { "CounterValueAmount", "N", p_strPath + "/CntrValAmt/Amt" },
                new[] { "CounterValueAmountCurrency", "S", p_strPath + "/CntrValAmt/Amt/@Ccy" },
                new[] { "CounterValueAmountSourceCurrency", "S", p_strPath + "/CntrValAmt/CcyXchg/SrcCcy" },
                new[] { "CounterValueAmountTargetCurrency", "S", p_strPath + "/CntrValAmt/CcyXchg/TrgtCcy" },
                new[] { "CounterValueAmountExchangeRate", "N", p_strPath + "/CntrValAmt/CcyXchg/XchgRate" },
            };
        }

        private static string[][] m_Join(params string[][][] p_arrParts)
        {
            List<string[]> l_lstProps = new List<string[]>();
            foreach (string[][] l_arrPart in p_arrParts)
                l_lstProps.AddRange(l_arrPart);
            return l_lstProps.ToArray();
        }

        private static readonly FmtLevel m_oCharges = new FmtLevel
        {
            Name = "Charges", Path = "Chrgs/Rcrd|Chrgs",
            Props = new string[][]
            {
                new[] { "ChargesType", "S", "Tp/Cd|Tp/Prtry/Id" },
                new[] { "ChargesAmount", "N", "Amt" },
                new[] { "ChargesCurrency", "S", "Amt/@Ccy" },
                new[] { "CreditDebitIndicator", "B", "CdtDbtInd" },
                new[] { "ChargesRate", "N", "Rate" },
                new[] { "ChargesBearer", "S", "Br" },
                new[] { "TaxId", "S", "Tax/Id" },
                new[] { "TaxRate", "N", "Tax/Rate" },
                new[] { "TaxAmount", "N", "Tax/Amt" },
                new[] { "TaxCurrency", "S", "Tax/Amt/@Ccy" },
            },
        };

        private static readonly FmtLevel m_oInterest = new FmtLevel
        {
            Name = "Interest", Path = "Intrst/Rcrd|Intrst",
            Props = new string[][]
            {
                new[] { "InterestAmount", "N", "Amt" },
                new[] { "InterestCurrency", "S", "Amt/@Ccy" },
                new[] { "CreditDebitIndicator", "B", "CdtDbtInd" },
                new[] { "InterestType", "S", "Tp/Cd|Tp/Prtry" },
            },
        };

        private static readonly FmtLevel m_oStatement = new FmtLevel
        {
            Name = "Statement", Path = "BkToCstmrStmt/Stmt",
            Props = new string[][]
            {
                new[] { "StatementId", "L", "ElctrncSeqNb|#SEQ" },
                new[] { "IBANAccountId", "S", "Acct/Id/IBAN" },
                new[] { "StatementLocalAccountId", "S", "Acct/Id/Othr/Id|#BBAN:Acct/Id/IBAN" },
                new[] { "StatementAccountOwner", "S", "Acct/Ownr/Nm" },
                new[] { "StatementBICAccount", "S", "Acct/Svcr/FinInstnId/BIC|Acct/Svcr/FinInstnId/BICFI" },
                new[] { "StatementNbrEntry", "L", "#COUNT:Ntry" },
                new[] { "Format", "S", "=CAMT053" },
                new[] { "AccountCurrency", "S", "Acct/Ccy" },
                new[] { "CreationDateTime", "D", "CreDtTm" },
                new[] { "OpeningBalanceAmount", "N", "Bal[Tp/CdOrPrtry/Cd=OPBD]/Amt|Bal[Tp/CdOrPrtry/Cd=PRCD]/Amt" },
                new[] { "OpeningBalanceCreditIndicator", "B", "Bal[Tp/CdOrPrtry/Cd=OPBD]/CdtDbtInd|Bal[Tp/CdOrPrtry/Cd=PRCD]/CdtDbtInd" },
                new[] { "OpeningBalanceDateTime", "D", "Bal[Tp/CdOrPrtry/Cd=OPBD]/Dt/Dt|Bal[Tp/CdOrPrtry/Cd=OPBD]/Dt/DtTm|Bal[Tp/CdOrPrtry/Cd=PRCD]/Dt/Dt|Bal[Tp/CdOrPrtry/Cd=PRCD]/Dt/DtTm" },
                new[] { "ClosingBalanceAmount", "N", "Bal[Tp/CdOrPrtry/Cd=CLBD]/Amt" },
                new[] { "ClosingBalanceCreditIndicator", "B", "Bal[Tp/CdOrPrtry/Cd=CLBD]/CdtDbtInd" },
                new[] { "ClosingBalanceDateTime", "D", "Bal[Tp/CdOrPrtry/Cd=CLBD]/Dt/Dt|Bal[Tp/CdOrPrtry/Cd=CLBD]/Dt/DtTm" },
                new[] { "ClosingAvailableBalanceAmount", "N", "Bal[Tp/CdOrPrtry/Cd=CLAV]/Amt" },
                new[] { "ClosingAvailableBalanceCreditIndicator", "B", "Bal[Tp/CdOrPrtry/Cd=CLAV]/CdtDbtInd" },
                new[] { "ClosingAvailableBalanceDateTime", "D", "Bal[Tp/CdOrPrtry/Cd=CLAV]/Dt/Dt|Bal[Tp/CdOrPrtry/Cd=CLAV]/Dt/DtTm" },
                new[] { "ForwardAvailableBalanceAmount", "N", "Bal[Tp/CdOrPrtry/Cd=FWAV]/Amt" },
                new[] { "ForwardAvailableBalanceCreditIndicator", "B", "Bal[Tp/CdOrPrtry/Cd=FWAV]/CdtDbtInd" },
                new[] { "ForwardAvailableBalanceDateTime", "D", "Bal[Tp/CdOrPrtry/Cd=FWAV]/Dt/Dt|Bal[Tp/CdOrPrtry/Cd=FWAV]/Dt/DtTm" },
            },
            Levels = new FmtLevel[]
            {
                new FmtLevel
                {
                    Name = "Entry", Path = "Ntry",
                    Props = m_Join(new string[][]
                    {
                        new[] { "StatementEntryId", "L", "#SEQ" },
                        new[] { "Reference", "S", "NtryRef" },
                        new[] { "Amount", "N", "Amt" },
                        new[] { "Currency", "S", "Amt/@Ccy" },
                        new[] { "CreditIndicator", "B", "CdtDbtInd" },
                        new[] { "ReversalIndicator", "B", "RvslInd" },
                        new[] { "BookingDateTime", "D", "BookgDt/Dt|BookgDt/DtTm" },
                        new[] { "ValueDateTime", "D", "ValDt/Dt|ValDt/DtTm" },
                        new[] { "AccountServicerReference", "S", "AcctSvcrRef" },
                        new[] { "PaymentInformationId", "S", "NtryDtls/Btch/PmtInfId" },
                        new[] { "AdditionalInformation", "S", "AddtlNtryInf" },
                        new[] { "AdditionalTransactionInformation", "S", "NtryDtls/TxDtls/AddtlTxInf" },
                        new[] { "BankTransactionCode", "S", "BkTxCd/Domn/Cd" },
                        new[] { "BankTransactionFamilyCode", "S", "BkTxCd/Domn/Fmly/Cd" },
                        new[] { "BankTransactionSubFamilyCode", "S", "BkTxCd/Domn/Fmly/SubFmlyCd" },
                        new[] { "BankTransactionLocalCode", "S", "BkTxCd/Prtry/Cd" },
                        new[] { "BankTransactionLocalCodeIssuer", "S", "BkTxCd/Prtry/Issr" },
                        new[] { "BankTransactionInternalCode", "S", _BTC_ },
                    }, m_Amounts("AmtDtls")),
                    Levels = new FmtLevel[]
                    {
                        m_oCharges,
                        m_oInterest,
                        new FmtLevel
                        {
                            Name = "EntryDetails", Path = "NtryDtls/TxDtls",
                            Props = m_Join(new string[][]
                            {
                                new[] { "MessageIdentification", "S", "Refs/MsgId" },
                                new[] { "PaymentInformationIdentification", "S", "Refs/PmtInfId" },
                                new[] { "AccountServiceReference", "S", "Refs/AcctSvcrRef" },
                                new[] { "InstructionId", "S", "Refs/InstrId" },
                                new[] { "EndToEndId", "S", "Refs/EndToEndId" },
                                new[] { "TransactionId", "S", "Refs/TxId" },
                                new[] { "MandateId", "S", "Refs/MndtId" },
                                new[] { "CheckNumber", "S", "Refs/ChqNb" },
                                new[] { "BankTransactionCode", "S", "BkTxCd/Domn/Cd" },
                                new[] { "BankTransactionFamilyCode", "S", "BkTxCd/Domn/Fmly/Cd" },
                                new[] { "BankTransactionSubFamilyCode", "S", "BkTxCd/Domn/Fmly/SubFmlyCd" },
                                new[] { "BankTransactionLocalCode", "S", "BkTxCd/Prtry/Cd" },
                                new[] { "BankTransactionLocalCodeIssuer", "S", "BkTxCd/Prtry/Issr" },
                                new[] { "BankTransactionInternalCode", "S", _BTC_ },
                                new[] { "DebtorName", "S", "RltdPties/Dbtr/Nm|RltdPties/Dbtr/Pty/Nm" },
                                new[] { "DebtorAccount", "S", "RltdPties/DbtrAcct/Id/IBAN|RltdPties/DbtrAcct/Id/Othr/Id" },
                                new[] { "UltimateDebtorName", "S", "RltdPties/UltmtDbtr/Nm|RltdPties/UltmtDbtr/Pty/Nm" },
                                new[] { "CreditorName", "S", "RltdPties/Cdtr/Nm|RltdPties/Cdtr/Pty/Nm" },
                                new[] { "CreditorAccount", "S", "RltdPties/CdtrAcct/Id/IBAN|RltdPties/CdtrAcct/Id/Othr/Id" },
                                new[] { "UltimateCreditorName", "S", "RltdPties/UltmtCdtr/Nm|RltdPties/UltmtCdtr/Pty/Nm" },
                                new[] { "PurposeCode", "S", "Purp/Cd" },
                                new[] { "RemittanceInformation", "S", "RmtInf/Ustrd" },
                                new[] { "RemittanceInformationRef", "S", "RmtInf/Strd/CdtrRefInf/Ref" },
                                new[] { "InterbankSettlementDate", "D", "RltdDts/IntrBkSttlmDt" },
                                new[] { "ReturnInformationReasonCode", "S", "RtrInf/Rsn/Cd" },
                            }, m_Amounts("AmtDtls")),
                            Levels = new FmtLevel[] { m_oCharges, m_oInterest },
                        },
                    },
                },
            },
        };

        private static readonly FmtLevel m_oNotification = new FmtLevel
        {
            Name = "Notification", Path = "BkToCstmrDbtCdtNtfctn/Ntfctn",
            Props = new string[][]
            {
                new[] { "NotificationId", "L", "ElctrncSeqNb|#SEQ" },
                new[] { "SourceNotificationId", "S", "Id" },
                new[] { "NtfLocalAccountId", "S", "Acct/Id/Othr/Id|#BBAN:Acct/Id/IBAN" },
                new[] { "NtfAccountOwner", "S", "Acct/Ownr/Nm" },
                new[] { "NtfBICAccount", "S", "Acct/Svcr/FinInstnId/BIC|Acct/Svcr/FinInstnId/BICFI" },
                new[] { "NtfNbrEntry", "L", "#COUNT:Ntry" },
                new[] { "CreationDateTime", "D", "CreDtTm" },
                new[] { "FromDateTime", "D", "FrToDt/FrDtTm" },
                new[] { "ToDateTime", "D", "FrToDt/ToDtTm" },
                new[] { "IBANAccountId", "S", "Acct/Id/IBAN" },
                new[] { "AccountCurrency", "S", "Acct/Ccy" },
                new[] { "AccountServicerBICFI", "S", "Acct/Svcr/FinInstnId/BIC|Acct/Svcr/FinInstnId/BICFI" },
                new[] { "AccountName", "S", "Acct/Nm" },
                new[] { "AccountOwner", "S", "Acct/Ownr/Nm" },
                new[] { "NbOfCreditEntries", "L", "TxsSummry/TtlCdtNtries/NbOfNtries" },
                new[] { "SumOfCreditEntries", "N", "TxsSummry/TtlCdtNtries/Sum" },
                new[] { "NbOfDebitEntries", "L", "TxsSummry/TtlDbtNtries/NbOfNtries" },
                new[] { "SumOfDebitEntries", "N", "TxsSummry/TtlDbtNtries/Sum" },
            },
            Levels = new FmtLevel[]
            {
                new FmtLevel
                {
                    Name = "Entry", Path = "Ntry",
                    Props = m_Join(new string[][]
                    {
                        new[] { "NotificationEntryId", "L", "#SEQ" },
                        new[] { "Reference", "S", "NtryRef" },
                        new[] { "Amount", "N", "Amt" },
                        new[] { "Currency", "S", "Amt/@Ccy" },
                        new[] { "CreditIndicator", "B", "CdtDbtInd" },
                        new[] { "Status", "S", "Sts/Cd|Sts" },
                        new[] { "ReversalIndicator", "B", "RvslInd" },
                        new[] { "BookingDateTime", "D", "BookgDt/Dt|BookgDt/DtTm" },
                        new[] { "ValueDateTime", "D", "ValDt/Dt|ValDt/DtTm" },
                        new[] { "AccountServicerReference", "S", "AcctSvcrRef" },
                        new[] { "PaymentInformationId", "S", "NtryDtls/Btch/PmtInfId" },
                        new[] { "BTCDomainCode", "S", "BkTxCd/Domn/Cd" },
                        new[] { "BTCFamilyCode", "S", "BkTxCd/Domn/Fmly/Cd" },
                        new[] { "BTCSubFamilyCode", "S", "BkTxCd/Domn/Fmly/SubFmlyCd" },
                        new[] { "BTCLocalCode", "S", "BkTxCd/Prtry/Cd" },
                        new[] { "BTCLocalCodeIssuer", "S", "BkTxCd/Prtry/Issr" },
                        new[] { "BTCInternalCode", "S", _BTC_ },
                        new[] { "AdditionnalEntryInformation", "S", "AddtlNtryInf" },
                    }, m_Amounts("AmtDtls")),
                    Levels = new FmtLevel[]
                    {
                        m_oCharges,
                        m_oInterest,
                        new FmtLevel
                        {
                            Name = "EntryDetails", Path = "NtryDtls/TxDtls",
                            Props = m_Join(new string[][]
                            {
                                new[] { "MessageIdentification", "S", "Refs/MsgId" },
                                new[] { "PaymentInformationIdentification", "S", "Refs/PmtInfId" },
                                new[] { "AccountServicerReference", "S", "Refs/AcctSvcrRef" },
                                new[] { "InstructionId", "S", "Refs/InstrId" },
                                new[] { "EndToEndId", "S", "Refs/EndToEndId" },
                                new[] { "TransactionId", "S", "Refs/TxId" },
                                new[] { "MandateId", "S", "Refs/MndtId" },
                                new[] { "CheckNumber", "S", "Refs/ChqNb" },
                                new[] { "BTCDomainCode", "S", "BkTxCd/Domn/Cd" },
                                new[] { "BTCFamilyCode", "S", "BkTxCd/Domn/Fmly/Cd" },
                                new[] { "BTCSubFamilyCode", "S", "BkTxCd/Domn/Fmly/SubFmlyCd" },
                                new[] { "BTCLocalCode", "S", "BkTxCd/Prtry/Cd" },
                                new[] { "BTCLocalCodeIssuer", "S", "BkTxCd/Prtry/Issr" },
                                new[] { "BTCInternalCode", "S", _BTC_ },
                                new[] { "InitiatingPartyName", "S", "RltdPties/InitgPty/Nm|RltdPties/InitgPty/Pty/Nm" },
                                new[] { "DebtorName", "S", "RltdPties/Dbtr/Nm|RltdPties/Dbtr/Pty/Nm" },
                                new[] { "DebtorAccount", "S", "RltdPties/DbtrAcct/Id/IBAN|RltdPties/DbtrAcct/Id/Othr/Id" },
                                new[] { "UltimateDebtorName", "S", "RltdPties/UltmtDbtr/Nm|RltdPties/UltmtDbtr/Pty/Nm" },
                                new[] { "CreditorName", "S", "RltdPties/Cdtr/Nm|RltdPties/Cdtr/Pty/Nm" },
                                new[] { "CreditorId", "S", "RltdPties/Cdtr/Id/PrvtId/Othr/Id|RltdPties/Cdtr/Id/OrgId/Othr/Id" },
                                new[] { "CreditorAccount", "S", "RltdPties/CdtrAcct/Id/IBAN|RltdPties/CdtrAcct/Id/Othr/Id" },
                                new[] { "UltimateCreditorName", "S", "RltdPties/UltmtCdtr/Nm|RltdPties/UltmtCdtr/Pty/Nm" },
                                new[] { "DebtorAgentBIC", "S", "RltdAgts/DbtrAgt/" + _BIC_.Replace("|", "|RltdAgts/DbtrAgt/") },
                                new[] { "CreditorAgentBIC", "S", "RltdAgts/CdtrAgt/" + _BIC_.Replace("|", "|RltdAgts/CdtrAgt/") },
                                new[] { "PurposeCode", "S", "Purp/Cd" },
                                new[] { "UnstructuredRemittanceInformation", "S", "RmtInf/Ustrd" },
                                new[] { "StructuredRemittanceInformationRef", "S", "RmtInf/Strd/CdtrRefInf/Ref" },
                                new[] { "InterbankSettlementDate", "D", "RltdDts/IntrBkSttlmDt" },
                                new[] { "ReturnInformationOriginatorName", "S", "RtrInf/Orgtr/Nm" },
                                new[] { "ReturnInformationReasonCode", "S", "RtrInf/Rsn/Cd" },
                                new[] { "ReturnInformationAdditionalInformation", "S", "RtrInf/AddtlInf" },
                                new[] { "AdditionalTransactionInformation", "S", "AddtlTxInf" },
                            }, m_Amounts("AmtDtls")),
                            Levels = new FmtLevel[] { m_oCharges, m_oInterest },
                        },
                    },
                },
            },
        };

        private static readonly FmtLevel m_oMessage = new FmtLevel
        {
            Name = "Message", Path = "CstmrPmtStsRpt",
            Props = new string[][]
            {
                new[] { "MessageBIC", "S", "GrpHdr/InitgPty/Id/OrgId/BICOrBEI|GrpHdr/InitgPty/Id/OrgId/AnyBIC|GrpHdr/DbtrAgt/" + _BIC_.Replace("|", "|GrpHdr/DbtrAgt/") },
                new[] { "MessageIdentification", "S", "GrpHdr/MsgId" },
                new[] { "CreationDateTime", "D", "GrpHdr/CreDtTm" },
                new[] { "InitiatingPartyBIC", "S", "GrpHdr/InitgPty/Id/OrgId/BICOrBEI|GrpHdr/InitgPty/Id/OrgId/AnyBIC" },
                new[] { "InitiatingPartyOtherId", "S", "GrpHdr/InitgPty/Id/OrgId/Othr/Id" },
                new[] { "CreditorAgentBIC", "S", "GrpHdr/CdtrAgt/" + _BIC_.Replace("|", "|GrpHdr/CdtrAgt/") },
                new[] { "DebtorAgentBIC", "S", "GrpHdr/DbtrAgt/" + _BIC_.Replace("|", "|GrpHdr/DbtrAgt/") },
                new[] { "OriginalMessageIdentification", "S", "OrgnlGrpInfAndSts/OrgnlMsgId" },
                new[] { "OriginalMessageNameIdentification", "S", "OrgnlGrpInfAndSts/OrgnlMsgNmId" },
                new[] { "OriginalNumberOfTransactions", "L", "OrgnlGrpInfAndSts/OrgnlNbOfTxs" },
                new[] { "GroupStatus", "S", "OrgnlGrpInfAndSts/GrpSts" },
                new[] { "OriginatorName", "S", "OrgnlGrpInfAndSts/StsRsnInf/Orgtr/Nm" },
                new[] { "OriginatorId", "S", "OrgnlGrpInfAndSts/StsRsnInf/Orgtr/Id/OrgId/BICOrBEI|OrgnlGrpInfAndSts/StsRsnInf/Orgtr/Id/OrgId/AnyBIC|OrgnlGrpInfAndSts/StsRsnInf/Orgtr/Id/OrgId/Othr/Id" },
                new[] { "ReasonCode", "S", "OrgnlGrpInfAndSts/StsRsnInf/Rsn/Cd" },
                new[] { "AdditionalInformation", "S", "OrgnlGrpInfAndSts/StsRsnInf/AddtlInf" },
            },
            Levels = new FmtLevel[]
            {
                new FmtLevel
                {
                    Name = "OriginalPaymentInformationAndStatus", Path = "OrgnlPmtInfAndSts",
                    Props = new string[][]
                    {
                        new[] { "OriginalPaymentInformationIdentification", "S", "OrgnlPmtInfId" },
                        new[] { "OriginalNumberOfTransactions", "L", "OrgnlNbOfTxs" },
                        new[] { "OriginalControlSum", "N", "OrgnlCtrlSum" },
                        new[] { "PaymentInformationStatus", "S", "PmtInfSts" },
                        new[] { "OriginatorName", "S", "StsRsnInf/Orgtr/Nm" },
                        new[] { "OriginatorId", "S", "StsRsnInf/Orgtr/Id/OrgId/BICOrBEI|StsRsnInf/Orgtr/Id/OrgId/AnyBIC|StsRsnInf/Orgtr/Id/OrgId/Othr/Id" },
                        new[] { "ReasonCode", "S", "StsRsnInf/Rsn/Cd" },
                        new[] { "AdditionalInformation", "S", "StsRsnInf/AddtlInf" },
                        // pain.002 gives the ordering account of a payment block in its transactions only
                        new[] { "IBAN", "S", "TxInfAndSts/OrgnlTxRef/DbtrAcct/Id/IBAN" },
                        new[] { "AccountCurrency", "S", "TxInfAndSts/OrgnlTxRef/DbtrAcct/Ccy" },
                        new[] { "AccountOwner", "S", "TxInfAndSts/OrgnlTxRef/Dbtr/Nm" },
                        new[] { "Ultimate", "S", "TxInfAndSts/OrgnlTxRef/UltmtDbtr/Nm" },
                        new[] { "PaymentCurrency", "S", "TxInfAndSts/OrgnlTxRef/Amt/InstdAmt/@Ccy" },
                        new[] { "ExecutionDate", "D", "TxInfAndSts/OrgnlTxRef/ReqdExctnDt/Dt|TxInfAndSts/OrgnlTxRef/ReqdExctnDt|TxInfAndSts/OrgnlTxRef/ReqdColltnDt" },
                    },
                    Levels = new FmtLevel[]
                    {
                        new FmtLevel
                        {
                            Name = "NumberOfTransactionsPerStatus", Path = "NbOfTxsPerSts",
                            Props = new string[][]
                            {
                                new[] { "DetailedNumberOfTransactions", "L", "DtldNbOfTxs" },
                                new[] { "DetailedStatus", "S", "DtldSts" },
                                new[] { "DetailedControlSum", "N", "DtldCtrlSum" },
                            },
                        },
                        new FmtLevel
                        {
                            Name = "TransactionInformationAndStatus", Path = "TxInfAndSts",
                            Props = new string[][]
                            {
                                new[] { "StatusIdentification", "S", "StsId" },
                                new[] { "OriginalInstructionId", "S", "OrgnlInstrId" },
                                new[] { "OriginalEndToEndId", "S", "OrgnlEndToEndId" },
                                new[] { "OriginalUETR", "S", "OrgnlUETR" },
                                new[] { "TransactionStatus", "S", "TxSts" },
                                new[] { "OriginatorName", "S", "StsRsnInf/Orgtr/Nm" },
                                new[] { "OriginatorId", "S", "StsRsnInf/Orgtr/Id/OrgId/BICOrBEI|StsRsnInf/Orgtr/Id/OrgId/AnyBIC|StsRsnInf/Orgtr/Id/OrgId/Othr/Id" },
                                new[] { "ReasonCode", "S", "StsRsnInf/Rsn/Cd" },
                                new[] { "AdditionalInformation", "S", "StsRsnInf/AddtlInf" },
                                new[] { "AccountServicerReference", "S", "AcctSvcrRef" },
                                new[] { "OriginalTrnInstructedAmount", "N", "OrgnlTxRef/Amt/InstdAmt" },
                                new[] { "OriginalTrnInstructedAmountCurrency", "S", "OrgnlTxRef/Amt/InstdAmt/@Ccy" },
                                new[] { "OriginalTrnEquivalentAmount", "N", "OrgnlTxRef/Amt/EqvtAmt/Amt" },
                                new[] { "OriginalTransactionEquivalentAmountCurrency", "S", "OrgnlTxRef/Amt/EqvtAmt/Amt/@Ccy" },
                                new[] { "OriginalTrnCurrencyOfTransfer", "S", "OrgnlTxRef/Amt/EqvtAmt/CcyOfTrf" },
                                new[] { "OriginalTrnReqCollectionDate", "D", "OrgnlTxRef/ReqdColltnDt" },
                                new[] { "OriginalTransactionReqExecutionDate", "D", "OrgnlTxRef/ReqdExctnDt/Dt|OrgnlTxRef/ReqdExctnDt" },
                                new[] { "CreditorSchemeIdentification", "S", "OrgnlTxRef/CdtrSchmeId/Id/PrvtId/Othr/Id" },
                                new[] { "InstructionPriority", "S", "OrgnlTxRef/PmtTpInf/InstrPrty" },
                                new[] { "SequenceType", "S", "OrgnlTxRef/PmtTpInf/SeqTp" },
                                new[] { "CategoryPurpose", "S", "OrgnlTxRef/PmtTpInf/CtgyPurp/Cd" },
                                new[] { "PaymentMethod", "S", "OrgnlTxRef/PmtMtd" },
                                new[] { "MandateIdentification", "S", "OrgnlTxRef/MndtRltdInf/MndtId" },
                                new[] { "MandateDateofSignature", "D", "OrgnlTxRef/MndtRltdInf/DtOfSgntr" },
                                new[] { "MandateFirstCollectionDate", "D", "OrgnlTxRef/MndtRltdInf/FrstColltnDt" },
                                new[] { "MandateFinalCollectionDate", "D", "OrgnlTxRef/MndtRltdInf/FnlColltnDt" },
                                new[] { "MandateFrequency", "S", "OrgnlTxRef/MndtRltdInf/Frqcy" },
                                new[] { "MandateAmendmentIndicator", "B", "OrgnlTxRef/MndtRltdInf/AmdmntInd" },
                                new[] { "OriginalMandateIdentification", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlMndtId" },
                                new[] { "OriginalCreditorSchemeIdentification", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlCdtrSchmeId/Id/PrvtId/Othr/Id" },
                                new[] { "OriginalCreditorAgentBIC", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlCdtrAgt/" + _BIC_.Replace("|", "|OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlCdtrAgt/") },
                                new[] { "OriginalDebtorName", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlDbtr/Nm" },
                                new[] { "OriginalDebtorIBAN", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlDbtrAcct/Id/IBAN" },
                                new[] { "OriginalDebtorAgentBIC", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlDbtrAgt/" + _BIC_.Replace("|", "|OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlDbtrAgt/") },
                                new[] { "OriginalFinalCollectionDate", "D", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlFnlColltnDt" },
                                new[] { "OriginalFrequency", "S", "OrgnlTxRef/MndtRltdInf/AmdmntInfDtls/OrgnlFrqcy" },
                                new[] { "RemittanceInformationUnstructured", "S", "OrgnlTxRef/RmtInf/Ustrd" },
                                new[] { "RemittanceInformationStructured", "S", "OrgnlTxRef/RmtInf/Strd/CdtrRefInf/Ref" },
                                new[] { "UltimateDebtorName", "S", "OrgnlTxRef/UltmtDbtr/Nm" },
                                new[] { "DebtorName", "S", "OrgnlTxRef/Dbtr/Nm" },
                                new[] { "DebtorIBAN", "S", "OrgnlTxRef/DbtrAcct/Id/IBAN" },
                                new[] { "DebtorAgentBIC", "S", "OrgnlTxRef/DbtrAgt/" + _BIC_.Replace("|", "|OrgnlTxRef/DbtrAgt/") },
                                new[] { "UltimateCreditorName", "S", "OrgnlTxRef/UltmtCdtr/Nm" },
                                new[] { "CreditorName", "S", "OrgnlTxRef/Cdtr/Nm" },
                                new[] { "CreditorIBAN", "S", "OrgnlTxRef/CdtrAcct/Id/IBAN" },
                                new[] { "CreditorAgentBIC", "S", "OrgnlTxRef/CdtrAgt/" + _BIC_.Replace("|", "|OrgnlTxRef/CdtrAgt/") },
                            },
                        },
                    },
                },
            },
        };

        private static readonly Regex m_oWorkRegex = new Regex(@"^(CAMT053|CAMT054|PAIN002)_2_NEXTBKMVT$", RegexOptions.IgnoreCase);
        private static readonly Regex m_oStepRegex = new Regex(@"^(@?[\w]+)(?:\[([^=\]]+)=([^\]]*)\])?$");
        #endregion

        #region Convert
        /// <summary>True for the works whose outputs are "&lt;output&gt;.0", "&lt;output&gt;.1", ….</summary>
        public static bool Handles(string p_strWork)
        {
            return m_oWorkRegex.IsMatch(p_strWork ?? "");
        }

        /// <summary>Writes one JSON file per statement / notification / message of p_strXmlFile, named
        /// p_strOutput + ".0", ".1", …; returns their number.</summary>
        public static int Convert(string p_strWork, string p_strXmlFile, string p_strOutput)
        {
            string l_strFormat = m_oWorkRegex.Match(p_strWork).Groups[1].Value.ToUpperInvariant();
            FmtLevel l_oLevel = l_strFormat == "CAMT053" ? m_oStatement : l_strFormat == "CAMT054" ? m_oNotification : m_oMessage;

            XmlDocument l_oDoc = new XmlDocument();
            l_oDoc.Load(p_strXmlFile);
            // the elements of the first level (Stmt, Ntfctn, CstmrPmtStsRpt), wherever they stand in the file
            List<XmlElement> l_lstItems = new List<XmlElement>();
            string l_strLast = l_oLevel.Path.Substring(l_oLevel.Path.LastIndexOf('/') + 1);
            foreach (XmlNode l_oNode in l_oDoc.GetElementsByTagName("*"))
                if (l_oNode is XmlElement && l_oNode.LocalName == l_strLast)
                    l_lstItems.Add((XmlElement)l_oNode);

            for (int l_iItem = 0; l_iItem < l_lstItems.Count; l_iItem++)
            {
                using (StreamWriter l_oStream = new StreamWriter(p_strOutput + "." + l_iItem.ToString(CultureInfo.InvariantCulture), false, new UTF8Encoding(false)))
                using (JsonTextWriter l_oJson = new JsonTextWriter(l_oStream))
                {
                    l_oJson.WriteStartObject();
                    l_oJson.WritePropertyName(l_oLevel.Name);
                    l_oJson.WriteStartArray();
                    m_WriteItem(l_oJson, l_oLevel, l_lstItems[l_iItem], l_iItem + 1);
                    l_oJson.WriteEndArray();
                    l_oJson.WriteEndObject();
                }
            }
            return l_lstItems.Count;
        }

        private static void m_WriteItem(JsonTextWriter p_oJson, FmtLevel p_oLevel, XmlElement p_oItem, int p_iRank)
        {
            p_oJson.WriteStartObject();
            foreach (string[] l_arrProp in p_oLevel.Props)
            {
                string l_strValue = m_Value(p_oItem, l_arrProp[2], p_iRank);
                if (string.IsNullOrEmpty(l_strValue))
                    continue;
                object l_oValue = m_Typed(l_strValue, l_arrProp[1]);
                if (l_oValue == null)
                    continue;
                p_oJson.WritePropertyName(l_arrProp[0]);
                p_oJson.WriteValue(l_oValue);
            }
            if (p_oLevel.Levels != null)
            {
                foreach (FmtLevel l_oSub in p_oLevel.Levels)
                {
                    List<XmlElement> l_lstSubItems = null;
                    foreach (string l_strPath in l_oSub.Path.Split('|'))
                    {
                        l_lstSubItems = m_Select(p_oItem, l_strPath);
                        if (l_lstSubItems.Count > 0)
                            break;
                    }
                    if (l_lstSubItems.Count == 0)
                        continue;
                    p_oJson.WritePropertyName(l_oSub.Name);
                    p_oJson.WriteStartArray();
                    for (int l_iSub = 0; l_iSub < l_lstSubItems.Count; l_iSub++)
                        m_WriteItem(p_oJson, l_oSub, l_lstSubItems[l_iSub], l_iSub + 1);
                    p_oJson.WriteEndArray();
                }
            }
            p_oJson.WriteEndObject();
        }
        #endregion

        #region Values
        private static string m_Value(XmlElement p_oItem, string p_strPaths, int p_iRank)
        {
            if (p_strPaths.StartsWith("=", StringComparison.Ordinal))
                return p_strPaths.Substring(1);
            if (p_strPaths.StartsWith("#CAT:", StringComparison.Ordinal))
            {
                StringBuilder l_sbValue = new StringBuilder();
                foreach (string l_strPath in p_strPaths.Substring(5).Split(','))
                    l_sbValue.Append(m_Text(p_oItem, l_strPath));
                return l_sbValue.ToString();
            }
            if (p_strPaths.StartsWith("#COUNT:", StringComparison.Ordinal))
                return m_Select(p_oItem, p_strPaths.Substring(7)).Count.ToString(CultureInfo.InvariantCulture);

            foreach (string l_strPath in p_strPaths.Split('|'))
            {
                string l_strValue;
                if (l_strPath == "#SEQ")
                    l_strValue = p_iRank.ToString(CultureInfo.InvariantCulture);
                else if (l_strPath.StartsWith("#BBAN:", StringComparison.Ordinal))
                {
                    l_strValue = m_Text(p_oItem, l_strPath.Substring(6));
                    l_strValue = l_strValue != null && l_strValue.Length > 4 ? l_strValue.Substring(4) : null;
                }
                else
                    l_strValue = m_Text(p_oItem, l_strPath);
                if (!string.IsNullOrEmpty(l_strValue))
                    return l_strValue;
            }
            return null;
        }

        private static object m_Typed(string p_strValue, string p_strKind)
        {
            switch (p_strKind)
            {
                case "N":
                    decimal l_decValue;
                    return decimal.TryParse(p_strValue, NumberStyles.Number, CultureInfo.InvariantCulture, out l_decValue) ? (object)l_decValue : null;
                case "L":
                    long l_lValue;
                    return long.TryParse(p_strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out l_lValue) ? (object)l_lValue : null;
                case "B":
                    return p_strValue == "CRDT" || string.Equals(p_strValue, "true", StringComparison.OrdinalIgnoreCase);
                case "D":
                    // the local clock time of the file: yyyy-MM-ddTHH:mm:ss, a date alone at midnight
                    string l_strDate = p_strValue.Length >= 19 ? p_strValue.Substring(0, 19) : p_strValue.Length >= 10 ? p_strValue.Substring(0, 10) + "T00:00:00" : p_strValue;
                    DateTime l_dtValue;
                    return DateTime.TryParseExact(l_strDate, "yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out l_dtValue) ? l_strDate : null;
                default:
                    return p_strValue;
            }
        }

        private static string m_Text(XmlElement p_oItem, string p_strPath)
        {
            int l_iAttr = p_strPath.IndexOf("/@", StringComparison.Ordinal);
            string l_strAttr = l_iAttr >= 0 ? p_strPath.Substring(l_iAttr + 2) : null;
            List<XmlElement> l_lstFound = m_Select(p_oItem, l_iAttr >= 0 ? p_strPath.Substring(0, l_iAttr) : p_strPath);
            if (l_lstFound.Count == 0)
                return null;
            string l_strText = l_strAttr != null ? l_lstFound[0].GetAttribute(l_strAttr) : l_lstFound[0].InnerText;
            return l_strText == null ? null : l_strText.Trim();
        }

        /// <summary>The elements reached from p_oFrom by the steps of p_strPath (local names, optional [path=value]).</summary>
        private static List<XmlElement> m_Select(XmlElement p_oFrom, string p_strPath)
        {
            List<XmlElement> l_lstCurrent = new List<XmlElement> { p_oFrom };
            foreach (string l_strStep in Regex.Split(p_strPath, @"/(?![^\[]*\])"))
            {
                Match l_oStep = m_oStepRegex.Match(l_strStep);
                List<XmlElement> l_lstNext = new List<XmlElement>();
                foreach (XmlElement l_oElement in l_lstCurrent)
                    foreach (XmlElement l_oChild in m_Children(l_oElement))
                        if (l_oChild.LocalName == l_oStep.Groups[1].Value
                            && (!l_oStep.Groups[2].Success || m_Text(l_oChild, l_oStep.Groups[2].Value) == l_oStep.Groups[3].Value))
                            l_lstNext.Add(l_oChild);
                l_lstCurrent = l_lstNext;
            }
            return l_lstCurrent;
        }

        private static List<XmlElement> m_Children(XmlElement p_oElement)
        {
            List<XmlElement> l_lstChildren = new List<XmlElement>();
            foreach (XmlNode l_oNode in p_oElement.ChildNodes)
                if (l_oNode is XmlElement)
                    l_lstChildren.Add((XmlElement)l_oNode);
            return l_lstChildren;
        }
        #endregion
    }
}

// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the work
// RALMEDEX/DTSPAY/JSONPYSXA_TO_XMLPYDTS, which turns the JSON payment request stored by TorsaTo's PayPostTrn
// ({"Transaction":[{TransactionType, IssuingAgentBIC, DebtorAgentBIC, InitiatingParty*, Debtor*, Beneficiary*,
// Creditor* (CreditorCode: the payee's code), TransactionAmount, TransactionAmountDecimalNb, TransactionTransfertCurrency, TransactionReference,
// TransactionExecutionDate (ddMMyyyy), TransactionReason, TransactionIntraCompanyIndicator,
// TransactionUrgentIndicator}]}) into the payment_list XML that ZALDALIN's APRUN.SplitXmlFile and IMP.RecordFromXmlFile
// read (//payment_list/payment/general/type, general/transaction_category, parties/..., transfer/...,
// instructions/...). One <payment> per transaction; an element is written only when its value is not empty; an IBAN
// account (AcctType 1) is written in its parts (bank country, IBAN key, BBAN).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CFFMTMODLib
{
    internal static class JsonPaymentToXml
    {
        /// <summary>Writes the payment_list of p_strJsonFile to p_strXmlFile; returns the number of payments.</summary>
        public static int Convert(string p_strJsonFile, string p_strXmlFile)
        {
            JObject l_oRoot;
            using (StreamReader l_oReader = new StreamReader(p_strJsonFile, Encoding.UTF8, true))
            using (JsonTextReader l_oJson = new JsonTextReader(l_oReader) { FloatParseHandling = FloatParseHandling.Decimal, DateParseHandling = DateParseHandling.None })
            {
                l_oRoot = JObject.Load(l_oJson);
            }

            JToken l_oTransactions = l_oRoot["Transaction"];
            List<JObject> l_lstTransactions = new List<JObject>();
            if (l_oTransactions is JArray)
            {
                foreach (JToken l_oItem in (JArray)l_oTransactions)
                    if (l_oItem is JObject)
                        l_lstTransactions.Add((JObject)l_oItem);
            }
            else if (l_oTransactions is JObject)
                l_lstTransactions.Add((JObject)l_oTransactions);

            if (l_lstTransactions.Count == 0)
                throw new ApplicationException("The JSON file [" + Path.GetFileName(p_strJsonFile) + "] holds no transaction.");

            XmlWriterSettings l_oSettings = new XmlWriterSettings { Indent = true, Encoding = new UTF8Encoding(false) };
            using (XmlWriter l_oXml = XmlWriter.Create(p_strXmlFile, l_oSettings))
            {
                l_oXml.WriteStartDocument();
                l_oXml.WriteStartElement("payment_list");
                l_oXml.WriteAttributeString("origin_application", "");
                l_oXml.WriteAttributeString("description", Path.GetFileName(p_strJsonFile));
                for (int i = 0; i < l_lstTransactions.Count; i++)
                    m_WritePayment(l_oXml, l_lstTransactions[i], i + 1);
                l_oXml.WriteEndElement();
                l_oXml.WriteEndDocument();
            }
            return l_lstTransactions.Count;
        }

        private static void m_WritePayment(XmlWriter p_oXml, JObject p_oTrn, int p_iNum)
        {
            string l_strTrnType = m_Value(p_oTrn, "TransactionType").ToUpperInvariant();
            string l_strType;
            if (l_strTrnType == "TREA")
                l_strType = "FT";       // treasury transfer (vts)
            else if (l_strTrnType == "SUPP")
                l_strType = m_IsDomestic(p_oTrn) ? "DO" : "IN";   // supplier payment, domestic (vdom) or international (vint)
            else
                throw new ApplicationException("Transaction " + p_iNum + ": TransactionType [" + m_Value(p_oTrn, "TransactionType") + "] is not TREA or SUPP.");

            p_oXml.WriteStartElement("payment");

            p_oXml.WriteStartElement("general");
            p_oXml.WriteElementString("type", l_strType);
            p_oXml.WriteElementString("transaction_category", l_strTrnType);
            p_oXml.WriteEndElement();

            p_oXml.WriteStartElement("parties");
            m_Element(p_oXml, "payor_name", m_Value(p_oTrn, "DebtorName1"));
            m_Group(p_oXml, "payor_infos", "payor_countrycode", m_Value(p_oTrn, "DebtorCountryCode"));
            m_Element(p_oXml, "orderingcustomer_name", m_Value(p_oTrn, "InitiatingPartyName"));
            // The ordering customer is registered by the import from its infos element: written with its name.
            m_Group(p_oXml, "orderingcustomer_infos",
                "", m_Value(p_oTrn, "InitiatingPartyName"),
                "orderingcustomer_nationalId", m_Value(p_oTrn, "InitiatingPartyNationalId"),
                "orderingcustomer_country", m_Value(p_oTrn, "InitiatingPartyCountryCode"));
            m_Element(p_oXml, "issuingbank_name", m_Value(p_oTrn, "IssuingAgentBIC"));
            m_Group(p_oXml, "issuingbank_infos", "issuingbank_BIC", m_Value(p_oTrn, "IssuingAgentBIC"));
            // An IBAN is written in its parts: country (of the bank), check digits (IBAN key), account (BBAN).
            string[] l_arrDebtor = m_IbanParts(m_Value(p_oTrn, "DebtorAcctId"), m_Value(p_oTrn, "DebtorAcctType"), m_Value(p_oTrn, "DebtorAcctCountryCode"));
            m_Element(p_oXml, "debited_account", l_arrDebtor[2]);
            m_Group(p_oXml, "debited_account_infos",
                "debited_account_accttype", m_AcctType(m_Value(p_oTrn, "DebtorAcctType")),
                "debited_account_IBANkey", l_arrDebtor[1]);
            m_Group(p_oXml, "payor_bank",
                "payor_bank_bic", m_Value(p_oTrn, "DebtorAgentBIC"),
                "payor_bank_countrycode", l_arrDebtor[0]);
            m_Element(p_oXml, "beneficiary_name", m_Value(p_oTrn, "BeneficiaryName"));
            m_Element(p_oXml, "beneficiary_identification_code", m_Value(p_oTrn, "CreditorCode"));
            m_Group(p_oXml, "beneficiary_infos", "beneficiary_countrycode", m_Value(p_oTrn, "BeneficiaryCountryCode"));

            p_oXml.WriteStartElement("payee");
            m_Group(p_oXml, "identification",
                "identification_code", m_Value(p_oTrn, "CreditorCode"),
                "payee_name", m_Value(p_oTrn, "CreditorName"),
                "country_code", m_Value(p_oTrn, "CreditorCountryCode"));
            string[] l_arrCreditor = m_IbanParts(m_Value(p_oTrn, "CreditorAcctId"), m_Value(p_oTrn, "CreditorAcctType"), m_Value(p_oTrn, "CreditorAgtCountryCode"));
            m_Group(p_oXml, "payee_account",
                "local_account_identifier", l_arrCreditor[2],
                "IBAN_key", l_arrCreditor[1],
                "identifier_type", m_AcctType(m_Value(p_oTrn, "CreditorAcctType")));
            m_Group(p_oXml, "payee_bank",
                "BIC_code", m_Value(p_oTrn, "CreditorAgtBIC"),
                "country_code", l_arrCreditor[0]);
            p_oXml.WriteEndElement();
            p_oXml.WriteEndElement();

            p_oXml.WriteStartElement("transfer");
            m_Element(p_oXml, "amount", m_Value(p_oTrn, "TransactionAmount"));
            m_Element(p_oXml, "amount_decimals", m_Value(p_oTrn, "TransactionAmountDecimalNb"));
            m_Element(p_oXml, "currency", m_Value(p_oTrn, "TransactionTransfertCurrency"));
            m_Element(p_oXml, "execution_date", m_Date(m_Value(p_oTrn, "TransactionExecutionDate")));
            m_Element(p_oXml, "reference", m_Value(p_oTrn, "TransactionReference"));
            m_Element(p_oXml, "reason", m_Value(p_oTrn, "TransactionReason"));
            p_oXml.WriteEndElement();

            p_oXml.WriteStartElement("instructions");
            m_Element(p_oXml, "intra_company", m_Value(p_oTrn, "TransactionIntraCompanyIndicator"));
            m_Element(p_oXml, "priority", m_Value(p_oTrn, "TransactionUrgentIndicator"));
            p_oXml.WriteEndElement();

            p_oXml.WriteEndElement();
        }

        /// <summary>Debtor and creditor sides in one country (account country codes, else party country, else IBAN prefix).</summary>
        private static bool m_IsDomestic(JObject p_oTrn)
        {
            string l_strDebtor = m_Country(m_Value(p_oTrn, "DebtorAcctCountryCode"), m_Value(p_oTrn, "DebtorCountryCode"), m_Value(p_oTrn, "DebtorAcctId"));
            string l_strCreditor = m_Country(m_Value(p_oTrn, "CreditorAgtCountryCode"), m_Value(p_oTrn, "CreditorCountryCode"), m_Value(p_oTrn, "CreditorAcctId"));
            return l_strDebtor.Length > 0 && string.Equals(l_strDebtor, l_strCreditor, StringComparison.OrdinalIgnoreCase);
        }

        private static string m_Country(string p_strAcctCountry, string p_strCountry, string p_strAcctId)
        {
            if (p_strAcctCountry.Length > 0)
                return p_strAcctCountry;
            if (p_strCountry.Length > 0)
                return p_strCountry;
            if (p_strAcctId.Length >= 2 && char.IsLetter(p_strAcctId[0]) && char.IsLetter(p_strAcctId[1]))
                return p_strAcctId.Substring(0, 2);
            return "";
        }

        /// <summary>Account type code of the JSON (0, 1, 2) as the account format of the XML (Local, IBAN, BBAN).</summary>
        private static string m_AcctType(string p_strType)
        {
            if (p_strType == "0")
                return "Local";
            if (p_strType == "1")
                return "IBAN";
            if (p_strType == "2")
                return "BBAN";
            return p_strType;
        }

        /// <summary>
        /// (bank country, IBAN key, account) of an account: for an IBAN (type 1) its country (when none is given),
        /// check digits and BBAN; else (given country, "", account).
        /// </summary>
        private static string[] m_IbanParts(string p_strAcctId, string p_strType, string p_strCountry)
        {
            if (p_strType == "1" && p_strAcctId.Length > 4)
                return new string[] { p_strCountry.Length > 0 ? p_strCountry : p_strAcctId.Substring(0, 2), p_strAcctId.Substring(2, 2), p_strAcctId.Substring(4) };
            return new string[] { p_strCountry, "", p_strAcctId };
        }

        /// <summary>ddMMyyyy as yyyy-MM-dd; any other text is kept as it is.</summary>
        private static string m_Date(string p_strDate)
        {
            DateTime l_dtDate;
            if (DateTime.TryParseExact(p_strDate, "ddMMyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out l_dtDate))
                return l_dtDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            return p_strDate;
        }

        private static string m_Value(JObject p_oTrn, string p_strName)
        {
            JToken l_oToken = p_oTrn[p_strName];
            if (l_oToken == null || l_oToken.Type == JTokenType.Null)
                return "";
            JValue l_oValue = l_oToken as JValue;
            string l_strValue = l_oValue != null ? System.Convert.ToString(l_oValue.Value, CultureInfo.InvariantCulture) : l_oToken.ToString(Newtonsoft.Json.Formatting.None);
            return (l_strValue ?? "").Trim();
        }

        private static void m_Element(XmlWriter p_oXml, string p_strName, string p_strValue)
        {
            if (!string.IsNullOrEmpty(p_strValue))
                p_oXml.WriteElementString(p_strName, p_strValue);
        }

        /// <summary>
        /// Writes element p_strName holding the given (name, value) pairs, when one value is not empty (a pair with
        /// no name only counts for that).
        /// </summary>
        private static void m_Group(XmlWriter p_oXml, string p_strName, params string[] p_arrNameValues)
        {
            bool l_bAny = false;
            for (int i = 1; i < p_arrNameValues.Length; i += 2)
                l_bAny |= !string.IsNullOrEmpty(p_arrNameValues[i]);
            if (!l_bAny)
                return;

            p_oXml.WriteStartElement(p_strName);
            for (int i = 0; i + 1 < p_arrNameValues.Length; i += 2)
                if (p_arrNameValues[i].Length > 0)
                    m_Element(p_oXml, p_arrNameValues[i], p_arrNameValues[i + 1]);
            p_oXml.WriteEndElement();
        }
    }
}

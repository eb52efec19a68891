// Stand-in for the Natixis bank API of instant payments (the calls of ZALDALIN ImplBANKAPI), answered from natixis.json
// and the signing certificate each client registered (a file of the data folder):
//   { "clients": [ { "client_id", "client_secret", "certificate": "<file of its signing certificate>" } ],
//     "accounts": [ "<IBAN a transfer may debit>" ] }
//   POST /natixis/oauth/token              Basic client_id:client_secret, form grant_type=client_credentials: a token
//   POST /natixis/payment-requests         Bearer token, X-Request-Id, Digest of the pain.001 body and Signature of
//                                          "x-request-id digest (request-target)" by the client's certificate: 201 with
//                                          the Location of the payment's status
//   GET  /natixis/payment-requests/{id}/status   same token and X-Request-Id, Signature of "x-request-id": the pain.002
//                                          report, ACCP (accepted) or RJCT AC01 when the debtor account is not the client's
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace Servers
{
    public class Natixis : IApi
    {
        private class Payment { public string Id, Token, RequestId, MsgId, EndToEndId; public bool Accepted; }

        private const string _PAIN002_ = "urn:iso:std:iso:20022:tech:xsd:pain.002.001.03";
        private readonly string m_strDir;
        private readonly Dictionary<string, JToken> m_dicTokens = new Dictionary<string, JToken>();
        private readonly List<Payment> m_lstPayments = new List<Payment>();

        public Natixis(string p_strDir) { m_strDir = p_strDir; }

        public Reply Answer(string p_strMethod, string p_strPath, HttpListenerRequest p_oRequest, string p_strBody)
        {
            if (!p_strPath.StartsWith("/natixis/")) return null;
            string l_strFile = Path.Combine(m_strDir, "natixis.json");
            JObject l_oData = File.Exists(l_strFile) ? JObject.Parse(File.ReadAllText(l_strFile)) : new JObject();
            JArray l_oClients = (JArray)l_oData["clients"] ?? new JArray();
            string l_strAuth = p_oRequest.Headers["Authorization"] ?? "";

            if (p_strMethod == "POST" && p_strPath == "/natixis/oauth/token")
            {
                string l_strBasic = l_strAuth.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(l_strAuth.Substring(6))) : "";
                JToken l_oClient = l_oClients.FirstOrDefault(c => (string)c["client_id"] + ":" + (string)c["client_secret"] == l_strBasic);
                if (l_oClient == null) return Json(401, "{\"error\":\"invalid_client\"}");
                if (!p_strBody.Split('&').Contains("grant_type=client_credentials")) return Json(400, "{\"error\":\"unsupported_grant_type\"}");
                string l_strToken = Guid.NewGuid().ToString("N");
                m_dicTokens[l_strToken] = l_oClient;
                return Json(200, "{\"access_token\":\"" + l_strToken + "\",\"token_type\":\"Bearer\",\"expires_in\":3600}");
            }

            string l_strBearer = l_strAuth.StartsWith("Bearer ") ? l_strAuth.Substring(7) : "";
            if (!m_dicTokens.TryGetValue(l_strBearer, out JToken l_oTokenClient)) return Json(401, "{\"error\":\"invalid_token\"}");
            string l_strRequestId = p_oRequest.Headers["X-Request-Id"] ?? "";

            if (p_strMethod == "POST" && p_strPath == "/natixis/payment-requests")
            {
                string l_strDigest = "SHA-256=" + Convert.ToBase64String(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(p_strBody)));
                if (l_strRequestId == "" || p_oRequest.Headers["Digest"] != l_strDigest) return Json(400, "{\"error\":\"bad X-Request-Id or Digest\"}");
                if (!m_Signed(p_oRequest, "post " + p_strPath, l_oTokenClient)) return Json(401, "{\"error\":\"invalid signature\"}");
                XmlDocument l_oPain = new XmlDocument { XmlResolver = null };
                l_oPain.LoadXml(p_strBody);
                Payment l_oPayment = new Payment
                {
                    Id = Guid.NewGuid().ToString("N"), Token = l_strBearer, RequestId = l_strRequestId,
                    MsgId = m_Text(l_oPain, "GrpHdr", "MsgId"), EndToEndId = m_Text(l_oPain, "PmtId", "EndToEndId"),
                    Accepted = ((JArray)l_oData["accounts"] ?? new JArray()).Any(a => (string)a == m_Text(l_oPain, "DbtrAcct", "IBAN"))
                };
                m_lstPayments.Add(l_oPayment);
                Reply l_oCreated = Json(201, "{\"paymentRequestResourceId\":\"" + l_oPayment.Id + "\"}");
                l_oCreated.Headers["Location"] = "http://" + p_oRequest.Url.Authority + "/natixis/payment-requests/" + l_oPayment.Id + "/status";
                return l_oCreated;
            }

            Match l_oStatus = Regex.Match(p_strPath, "^/natixis/payment-requests/([0-9a-f]+)/status$");
            if (p_strMethod == "GET" && l_oStatus.Success)
            {
                Payment l_oPayment = m_lstPayments.FirstOrDefault(p => p.Id == l_oStatus.Groups[1].Value);
                if (l_oPayment == null) return Json(404, "{\"error\":\"unknown payment request\"}");
                if (l_oPayment.Token != l_strBearer || l_oPayment.RequestId != l_strRequestId) return Json(403, "{\"error\":\"not the requester of the payment\"}");
                if (!m_Signed(p_oRequest, null, l_oTokenClient)) return Json(401, "{\"error\":\"invalid signature\"}");
                string l_strTx = "<StsId>" + l_oPayment.Id.Substring(0, 16).ToUpperInvariant() + "</StsId><OrgnlEndToEndId>" + SecurityEscape(l_oPayment.EndToEndId) + "</OrgnlEndToEndId>" +
                                 (l_oPayment.Accepted ? "<TxSts>ACCP</TxSts>" : "<TxSts>RJCT</TxSts><StsRsnInf><Rsn><Cd>AC01</Cd></Rsn><AddtlInf>Debtor account unknown</AddtlInf></StsRsnInf>");
                return new Reply(200, "application/xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Document xmlns=\"" + _PAIN002_ + "\"><CstmrPmtStsRpt>" +
                    "<GrpHdr><MsgId>" + l_oPayment.Id + "</MsgId><CreDtTm>" + DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss") + "</CreDtTm></GrpHdr>" +
                    "<OrgnlGrpInfAndSts><OrgnlMsgId>" + SecurityEscape(l_oPayment.MsgId) + "</OrgnlMsgId><OrgnlMsgNmId>pain.001.001.03</OrgnlMsgNmId></OrgnlGrpInfAndSts>" +
                    "<OrgnlPmtInfAndSts><OrgnlPmtInfId>" + SecurityEscape(l_oPayment.MsgId) + "</OrgnlPmtInfId><TxInfAndSts>" + l_strTx + "</TxInfAndSts></OrgnlPmtInfAndSts>" +
                    "</CstmrPmtStsRpt></Document>");
            }
            return null;
        }

        /// <summary>
        /// The Signature header ("Signature keyId=..,algorithm=\"rsa-sha256\",headers=\"..\",signature=\"..\"") checked with
        /// the certificate the client registered: the key id is its thumbprint, the signature is over the listed headers.
        /// </summary>
        private bool m_Signed(HttpListenerRequest p_oRequest, string p_strTarget, JToken p_oClient)
        {
            Dictionary<string, string> l_dicSig = Regex.Matches(p_oRequest.Headers["Signature"] ?? "", "(\\w+)=\"([^\"]*)\"").Cast<Match>()
                                                       .ToDictionary(m => m.Groups[1].Value, m => m.Groups[2].Value);
            string l_strCert = Path.Combine(m_strDir, (string)p_oClient["certificate"] ?? "");
            if (!l_dicSig.ContainsKey("keyId") || !l_dicSig.ContainsKey("signature") || !l_dicSig.ContainsKey("headers") || !File.Exists(l_strCert)) return false;
            X509Certificate2 l_oCert = new X509Certificate2(l_strCert);
            if (!string.Equals(l_dicSig["keyId"], l_oCert.Thumbprint, StringComparison.OrdinalIgnoreCase)) return false;
            string l_strSigned = string.Join("\n", l_dicSig["headers"].Split(' ').Select(h => h == "(request-target)" ? h + ": " + p_strTarget : h + ": " + p_oRequest.Headers[h]));
            byte[] l_arrHash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(l_strSigned));
            return ((RSACryptoServiceProvider)l_oCert.PublicKey.Key).VerifyHash(l_arrHash, CryptoConfig.MapNameToOID("SHA256"), Convert.FromBase64String(l_dicSig["signature"]));
        }

        private static string m_Text(XmlDocument p_oDoc, string p_strParent, string p_strName)
        {
            XmlNode l_oNode = p_oDoc.SelectSingleNode("//*[local-name()='" + p_strParent + "']//*[local-name()='" + p_strName + "']");
            return l_oNode == null ? "" : l_oNode.InnerText;
        }

        private static string SecurityEscape(string p_strText) { return System.Security.SecurityElement.Escape(p_strText ?? ""); }

        private static Reply Json(int p_iStatus, string p_strBody) { return new Reply(p_iStatus, "application/json", p_strBody); }
    }
}

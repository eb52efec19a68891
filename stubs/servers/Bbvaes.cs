// Stand-in for the BBVA ES bank API of instant payments (the calls of ZALDALIN ImplBANKAPI and the OTP page it sends the
// user to), answered from bbvaes.json:
//   { "clients": [ "<Basic credentials of a client>" ], "codes": [ "<authorization code of a user signed in>" ],
//     "otp": "<code the user receives>", "accounts": [ "<account a transfer may debit>" ] }
//   POST /bbvaes/token       Basic client, form grant_type=authorization_code, code (once), redirect_uri: an access token
//   POST /bbvaes/payments    "jwt <access token>": the transfer waits for the OTP: 428 {data: {token, ticket}};
//                            "jwt <token of the 428>": once the OTP is given, the same transfer is created: 201
//                            {data: {id}, result: {info}}; a refusal gives {result: {code, info}}
//   GET  /bbvaes/otp?ticket=&back_url=   the page asking for the OTP; POST /bbvaes/otp (ticket, back_url, otp) signs
//                            the transfer and sends the user back to back_url?result=OK&ticket=
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Servers
{
    public class Bbvaes : IApi
    {
        private class Payment { public string Token, Ticket; public JToken Transfer; public bool Signed, Created; }

        private readonly string m_strFile;
        private readonly HashSet<string> m_oUsedCodes = new HashSet<string>();
        private readonly HashSet<string> m_oAccessTokens = new HashSet<string>();
        private readonly List<Payment> m_lstPayments = new List<Payment>();

        public Bbvaes(string p_strFile) { m_strFile = p_strFile; }

        public Reply Answer(string p_strMethod, string p_strPath, HttpListenerRequest p_oRequest, string p_strBody)
        {
            if (!p_strPath.StartsWith("/bbvaes/")) return null;
            JObject l_oData = File.Exists(m_strFile) ? JObject.Parse(File.ReadAllText(m_strFile)) : new JObject();
            string l_strAuth = p_oRequest.Headers["Authorization"] ?? "";

            if (p_strMethod == "POST" && p_strPath == "/bbvaes/token")
            {
                Dictionary<string, string> l_oForm = Form(p_strBody);
                if (!m_List(l_oData, "clients").Any(c => "Basic " + c == l_strAuth)) return Json(401, new JObject(new JProperty("error", "invalid_client")));
                if (m_Get(l_oForm, "grant_type") != "authorization_code") return Json(400, new JObject(new JProperty("error", "unsupported_grant_type")));
                string l_strCode = m_Get(l_oForm, "code");
                if (!m_List(l_oData, "codes").Contains(l_strCode) || !m_oUsedCodes.Add(l_strCode) || m_Get(l_oForm, "redirect_uri") == "")
                    return Json(400, new JObject(new JProperty("error", "invalid_grant")));
                string l_strToken = Guid.NewGuid().ToString("N");
                m_oAccessTokens.Add(l_strToken);
                return Json(200, new JObject(new JProperty("access_token", l_strToken), new JProperty("token_type", "jwt"), new JProperty("expires_in", 3600)));
            }

            if (p_strMethod == "POST" && p_strPath == "/bbvaes/payments")
            {
                string l_strToken = l_strAuth.StartsWith("jwt ") ? l_strAuth.Substring(4) : "";
                JToken l_oTransfer = JToken.Parse(p_strBody);
                Payment l_oPayment = m_lstPayments.FirstOrDefault(p => p.Token == l_strToken);
                if (m_oAccessTokens.Contains(l_strToken))
                {
                    if (!m_List(l_oData, "accounts").Contains((string)l_oTransfer.SelectToken("originAccount.id")))
                        return Result(422, "Unknown origin account");
                    l_oPayment = new Payment { Token = Guid.NewGuid().ToString("N"), Ticket = Guid.NewGuid().ToString("N"), Transfer = l_oTransfer };
                    m_lstPayments.Add(l_oPayment);
                    JObject l_oOtp = new JObject(new JProperty("data", new JObject(new JProperty("token", l_oPayment.Token), new JProperty("ticket", l_oPayment.Ticket))));
                    l_oOtp["result"] = new JObject(new JProperty("code", 428), new JProperty("info", "OTP required"));
                    return Json(428, l_oOtp);
                }
                if (l_oPayment == null) return Result(401, "Invalid token");
                if (!l_oPayment.Signed) return Result(403, "OTP not validated");
                if (l_oPayment.Created || !JToken.DeepEquals(l_oPayment.Transfer, l_oTransfer)) return Result(409, "Not the transfer signed by the OTP");
                l_oPayment.Created = true;
                JObject l_oDone = new JObject(new JProperty("data", new JObject(new JProperty("id", "BBVA" + l_oPayment.Ticket.Substring(0, 12).ToUpperInvariant()))));
                l_oDone["result"] = new JObject(new JProperty("code", 201), new JProperty("info", "Transfer created"));
                return Json(201, l_oDone);
            }

            if (p_strPath == "/bbvaes/otp")
            {
                Dictionary<string, string> l_oForm = p_strMethod == "POST" ? Form(p_strBody)
                    : p_oRequest.QueryString.AllKeys.Where(k => k != null).ToDictionary(k => k, k => p_oRequest.QueryString[k]);
                Payment l_oPayment = m_lstPayments.FirstOrDefault(p => p.Ticket == m_Get(l_oForm, "ticket"));
                if (l_oPayment == null) return new Reply(404, "text/plain", "Unknown ticket");
                if (p_strMethod == "GET")
                    return new Reply(200, "text/html", "<html><body><form method=\"post\" action=\"/bbvaes/otp\">" +
                        "<input type=\"hidden\" name=\"ticket\" value=\"" + WebUtility.HtmlEncode(l_oPayment.Ticket) + "\"/>" +
                        "<input type=\"hidden\" name=\"back_url\" value=\"" + WebUtility.HtmlEncode(m_Get(l_oForm, "back_url")) + "\"/>" +
                        "OTP <input name=\"otp\"/><input type=\"submit\"/></form></body></html>");
                if (m_Get(l_oForm, "otp") != (string)l_oData["otp"]) return new Reply(403, "text/plain", "Wrong OTP");
                l_oPayment.Signed = true;
                string l_strBack = m_Get(l_oForm, "back_url");
                Reply l_oBack = new Reply(302, "text/plain", "");
                l_oBack.Headers["Location"] = l_strBack + (l_strBack.Contains("?") ? "&" : "?") + "result=OK&ticket=" + l_oPayment.Ticket;
                return l_oBack;
            }
            return null;
        }

        /// <summary>Form fields of an application/x-www-form-urlencoded body, decoded.</summary>
        private static Dictionary<string, string> Form(string p_strBody)
        {
            return Program.Form(p_strBody).ToDictionary(f => WebUtility.UrlDecode(f.Key), f => WebUtility.UrlDecode(f.Value));
        }

        private static string m_Get(Dictionary<string, string> p_oFields, string p_strName)
        {
            return p_oFields.TryGetValue(p_strName, out string l_strValue) ? l_strValue ?? "" : "";
        }

        private static List<string> m_List(JObject p_oData, string p_strName)
        {
            return ((JArray)p_oData[p_strName] ?? new JArray()).Select(t => (string)t).ToList();
        }

        private static Reply Result(int p_iStatus, string p_strInfo)
        {
            return Json(p_iStatus, new JObject(new JProperty("result", new JObject(new JProperty("code", p_iStatus), new JProperty("info", p_strInfo)))));
        }

        private static Reply Json(int p_iStatus, JToken p_oBody) { return new Reply(p_iStatus, "application/json", p_oBody.ToString(Formatting.None)); }
    }
}

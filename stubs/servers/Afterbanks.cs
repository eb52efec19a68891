// Stand-in for the Afterbanks web API (V3): supported banks, a subscription's products and their
// transactions, answered from afterbanks.json:
//   { "servicekey": "...", "banks": [ { "country_code", "service", "swift", "fullname",
//       "users": [ { "user", "pass", "products": [ { "product", "description", "iban", "currency",
//           "transactions": [ { "date": "dd-MM-yyyy", "date2", "amount", "description", "balance",
//                               "transactionId", "categoryId" } ] } ] } ] } ] }
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Servers
{
    public class Afterbanks : IApi
    {
        private readonly string m_strFile;

        public Afterbanks(string p_strFile) { m_strFile = p_strFile; }

        public Reply Answer(string p_strMethod, string p_strPath, HttpListenerRequest p_oRequest, string p_strBody)
        {
            if (p_strMethod != "POST" || (p_strPath != "/V3/" && p_strPath != "/V3/forms/")) return null;
            JObject l_oData = File.Exists(m_strFile) ? JObject.Parse(File.ReadAllText(m_strFile)) : new JObject();
            Dictionary<string, string> l_oForm = Program.Form(p_strBody).ToDictionary(f => WebUtility.UrlDecode(f.Key), f => WebUtility.UrlDecode(f.Value));
            l_oForm.TryGetValue("servicekey", out string l_strKey);
            if (l_strKey == null || l_strKey != (string)l_oData["servicekey"])
                return new Reply(403, "text/plain", "Invalid servicekey");
            JArray l_oBanks = (JArray)l_oData["banks"] ?? new JArray();

            if (p_strPath == "/V3/forms/")
                return Json(new JArray(l_oBanks.Select(b => new JObject(
                    new JProperty("country_code", b["country_code"]), new JProperty("service", b["service"]),
                    new JProperty("swift", b["swift"]), new JProperty("fullname", b["fullname"])))));

            l_oForm.TryGetValue("service", out string l_strService);
            l_oForm.TryGetValue("user", out string l_strUser);
            l_oForm.TryGetValue("pass", out string l_strPass);
            l_oForm.TryGetValue("products", out string l_strProducts);
            JToken l_oBank = l_oBanks.FirstOrDefault(b => (string)b["service"] == l_strService);
            if (l_oBank == null) return new Reply(200, "text/plain", "Unknown service " + l_strService);
            JToken l_oUser = ((JArray)l_oBank["users"] ?? new JArray()).FirstOrDefault(u => (string)u["user"] == l_strUser && (string)u["pass"] == l_strPass);
            if (l_oUser == null) return new Reply(200, "text/plain", "Invalid credentials");
            JArray l_oUserProducts = (JArray)l_oUser["products"] ?? new JArray();

            if (l_strProducts == "GLOBAL")
                return Json(new JArray(l_oUserProducts.Select(p => new JObject(
                    new JProperty("product", p["product"]), new JProperty("description", p["description"]),
                    new JProperty("iban", p["iban"])))));

            l_oForm.TryGetValue("startdate", out string l_strStart);
            DateTime l_dtStart = DateTime.ParseExact(l_strStart ?? "", "dd-MM-yyyy", CultureInfo.InvariantCulture);
            var l_oAsked = new HashSet<string>((l_strProducts ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            return Json(new JArray(l_oUserProducts.Where(p => l_oAsked.Contains((string)p["product"])).Select(p => new JObject(
                new JProperty("product", p["product"]), new JProperty("currency", p["currency"]),
                new JProperty("description", p["description"]),
                new JProperty("transactions", new JArray(((JArray)p["transactions"] ?? new JArray()).Where(t =>
                    DateTime.ParseExact((string)t["date"], "dd-MM-yyyy", CultureInfo.InvariantCulture) >= l_dtStart)))))));
        }

        private static Reply Json(JToken p_oBody) { return new Reply(200, "application/json", p_oBody.ToString(Formatting.None)); }
    }
}

// Stand-in for the loyalty backends: the loyalty app server (001/006 APP_BRITETOR) and the PLXID
// point service (014 PLXID).
// - App: form login -> access_token; the customer's pending fuel orders (AppOrders, set by a test
//   or a run); order and payment notifies. Each app call needs a Bearer token it issued, and its
//   checkSum must be the RSA encoding (public key) of the SHA-256 hex of the signed values: it is
//   decoded with the private key stored compressed in MD.RPTTEMPS 'SyncBRITETORAppPrivateKey' of
//   Server.Database. A bad checksum is refused.
// - PLXID: JSON login -> accessToken; transaction record (points earned from the amount, points
//   spent taken from the member's voucher points first, then reward points); init payment.
//   Calls need "Authorization: Token <accessToken>". Members are the service's own data (Members).
// - ID (003 EvvaVio's KTM_BRITETOR_URL_GET_PLXID): the member whose id (leading zeros aside), phone or
//   tax number is idNumber, statusCode "1"; else "0". Write-log (KTM_BRITETOR_URL_WRITELOG, Bearer
//   <accessToken>): each transaction earns its member amount/1000 points; a batch naming an unknown
//   member is refused (statusCode "0", data [{reason}]).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    /// <summary>A PLXID member's balances.</summary>
    public sealed class LoyaltyMember
    {
        public long Points;
        public long VoucherPoints;
        public string Name, Phone, TaxNumber;
    }

    public static class Loyalty
    {
        /// <summary>The app's fuel orders, JSON as the app sends them; /app/orders answers those of the customer asked for.</summary>
        public static readonly List<JObject> AppOrders = new List<JObject>();
        public static readonly ConcurrentDictionary<string, LoyaltyMember> Members = new ConcurrentDictionary<string, LoyaltyMember>();
        private static readonly ConcurrentDictionary<string, string> AppTokens = new ConcurrentDictionary<string, string>();
        private static readonly ConcurrentDictionary<string, string> PlxidTokens = new ConcurrentDictionary<string, string>();

        [Route("POST", "/app/token")]
        public static Reply AppToken(Request r)
        {
            var form = HttpUtility.ParseQueryString(r.Body ?? "");
            if (string.IsNullOrEmpty(form["username"]) || string.IsNullOrEmpty(form["password"]) || string.IsNullOrEmpty(form["client_id"]))
                return Reply.Json(new JObject { ["error"] = "invalid_grant", ["error_description"] = "username, password and client_id are required" }.ToString(), 400);
            string token = Guid.NewGuid().ToString("N");
            AppTokens[token] = form["username"];
            return Reply.Json(new JObject { ["access_token"] = token, ["token_type"] = "bearer", ["expires_in"] = 3600 }.ToString());
        }

        [Route("POST", "/app/orders")]
        public static Reply AppOrdersOfCustomer(Request r)
        {
            if (!Authorized(r, "Bearer", AppTokens)) return Unauthorized();
            JObject q = JObject.Parse(r.Body);
            string signed = string.Join(" | ", new[] { "requestId", "requestDate", "britetorId", "phoneNumber", "licensePlate" }.Select(k => (string)q[k]));
            if (!ChecksumValid(signed, (string)q["checkSum"])) return AppAnswer("400", "checkSum invalid", null, 400);
            string id = ((string)q["britetorId"] ?? "").TrimStart('0');
            JArray data;
            lock (AppOrders)
                data = new JArray(AppOrders.Where(o => id != "" ? ((string)o["britetorId"] ?? "").TrimStart('0') == id : (string)o["phoneNumber"] == (string)q["phoneNumber"]).Select(o => o.DeepClone()));
            return AppAnswer("200", data.Count + " order(s)", data);
        }

        [Route("POST", "/app/orders/notify")]
        public static Reply AppOrderNotify(Request r)
        {
            if (!Authorized(r, "Bearer", AppTokens)) return Unauthorized();
            JObject n = JObject.Parse(r.Body);
            string checkSum = (string)n["checkSum"];
            n.Remove("checkSum");
            string signed = string.Join(" | ", n.PropertyValues().Select(v => v.Type == JTokenType.String ? (string)v : v.ToString(Formatting.None)));
            if (!ChecksumValid(signed, checkSum)) return AppAnswer("400", "checkSum invalid", null, 400);
            JObject order;
            lock (AppOrders)
            {
                order = AppOrders.FirstOrDefault(o => (string)o["orderCode"] == (string)n["orderCode"]);
                if (order != null) order["statusOrder"] = 1;
            }
            return order == null ? AppAnswer("404", "order " + n["orderCode"] + " not found", null)
                                 : AppAnswer("200", "order " + n["orderCode"] + " finished", null);
        }

        [Route("POST", "/app/notify/payment")]
        public static Reply AppPaymentNotify(Request r)
        {
            if (!Authorized(r, "Bearer", AppTokens)) return Unauthorized();
            JObject p = JObject.Parse(r.Body);
            string signed = string.Join(" | ", new[] { "requestId", "requestDate", "orgCode", "title", "content" }.Select(k => (string)p[k]));
            if (!ChecksumValid(signed, (string)p["checkSum"])) return Reply.Json(new JObject { ["code"] = "400", ["message"] = "checkSum invalid" }.ToString());
            var ids = p["britetorIds"] as JArray;
            return Reply.Json(new JObject { ["code"] = "200", ["message"] = "sent to " + (ids?.Count ?? 0) + " customer(s)" }.ToString());
        }

        [Route("POST", "/plxid/token")]
        public static Reply PlxidToken(Request r)
        {
            JObject login = JObject.Parse(r.Body);
            if (string.IsNullOrEmpty((string)login["username"]) || string.IsNullOrEmpty((string)login["password"]))
                return Reply.Json(new JObject { ["statusCode"] = "0", ["message"] = "username and password are required", ["data"] = null }.ToString());
            string token = Guid.NewGuid().ToString("N");
            PlxidTokens[token] = (string)login["username"];
            return Reply.Json(new JObject { ["statusCode"] = "1", ["message"] = "OK", ["data"] = new JObject { ["accessToken"] = token } }.ToString());
        }

        [Route("POST", "/plxid/trans")]
        public static Reply PlxidTransRecord(Request r)
        {
            if (!Authorized(r, "Token", PlxidTokens)) return Unauthorized();
            JObject q = JObject.Parse(r.Body);
            var items = new JArray();
            foreach (JObject rec in (JArray)q["data"])
            {
                if (!Members.TryGetValue((string)rec["britetorId"] ?? "", out LoyaltyMember m))
                {
                    items.Add(new JObject { ["statusCode"] = "404", ["message"] = "britetorId " + rec["britetorId"] + " not found" });
                    continue;
                }
                long spent = (long)rec["pointSpent"], earned = (long)rec["amount"] / 1000, voucher, reward;
                lock (m)
                {
                    voucher = Math.Min(spent, m.VoucherPoints);
                    reward = spent - voucher;
                    if (reward > m.Points)
                    {
                        items.Add(new JObject { ["statusCode"] = "2", ["message"] = "not enough points" });
                        continue;
                    }
                    m.VoucherPoints -= voucher;
                    m.Points += earned - reward;
                }
                var info = (JObject)rec.DeepClone();
                info["pointEarned"] = earned;
                info["voucherPoint"] = voucher;
                info["rewardPoint"] = reward;
                items.Add(new JObject { ["statusCode"] = "1", ["message"] = "OK", ["txInfo"] = info });
            }
            return Reply.Json(new JObject { ["responseId"] = q["requestId"], ["statusCode"] = "1", ["message"] = "OK", ["data"] = items, ["responseDate"] = Now() }.ToString());
        }

        [Route("POST", "/plxid/payment")]
        public static Reply PlxidInitPayment(Request r)
        {
            if (!Authorized(r, "Token", PlxidTokens)) return Unauthorized();
            JObject p = JObject.Parse(r.Body);
            string error = !Members.ContainsKey((string)p["britetorId"] ?? "") ? "britetorId " + p["britetorId"] + " not found"
                         : (long)p["moneyAmount"] <= 0 ? "moneyAmount must be positive" : null;
            return Reply.Json(new JObject
            {
                ["responseId"] = p["requestId"], ["statusCode"] = error == null ? "1" : "0", ["message"] = error ?? "OK", ["responseDate"] = Now(),
                ["data"] = error == null ? new JObject { ["txnId"] = p["txnId"], ["paymentId"] = Guid.NewGuid().ToString("N") } : null
            }.ToString());
        }

        [Route("POST", "/loyalty/id")]
        public static Reply BritetorId(Request r)
        {
            string id = (string)JObject.Parse(r.Body)["idNumber"] ?? "";
            var found = Members.FirstOrDefault(m => m.Key.TrimStart('0') == id.TrimStart('0') || m.Value.Phone == id || m.Value.TaxNumber == id);
            if (id == "" || found.Value == null) return Reply.Json(new JObject { ["statusCode"] = "0", ["message"] = "Không tìm thấy khách hàng " + id }.ToString());
            return Reply.Json(new JObject
            {
                ["statusCode"] = "1", ["message"] = "OK", ["britetorId"] = found.Key, ["name"] = found.Value.Name, ["phone"] = found.Value.Phone, ["taxNumber"] = found.Value.TaxNumber
            }.ToString());
        }

        [Route("POST", "/loyalty/writelog")]
        public static Reply WriteLog(Request r)
        {
            if (!HasPlxidToken(r)) return Unauthorized();
            var transactions = ((JArray)JObject.Parse(r.Body)["transactions"]).Cast<JObject>().ToList();
            JObject unknown = transactions.FirstOrDefault(t => !Members.ContainsKey((string)t["britetorId"] ?? ""));
            if (unknown != null)
                return Reply.Json(new JObject { ["statusCode"] = "0", ["data"] = new JArray(new JObject { ["txnId"] = unknown["txnId"], ["reason"] = "britetorId " + unknown["britetorId"] + " not found" }) }.ToString());
            var data = new JArray();
            foreach (JObject t in transactions)
            {
                LoyaltyMember m = Members[(string)t["britetorId"]];
                long earned = (long)(decimal)t["amount"] / 1000;
                lock (m) m.Points += earned;
                data.Add(new JObject { ["txnId"] = t["txnId"], ["pointEarned"] = earned, ["reason"] = "OK" });
            }
            return Reply.Json(new JObject { ["statusCode"] = "1", ["message"] = "OK", ["data"] = data }.ToString());
        }

        /// <summary>The request carries a Bearer token that /plxid/token issued.</summary>
        public static bool HasPlxidToken(Request r) => Authorized(r, "Bearer", PlxidTokens);

        private static bool Authorized(Request r, string scheme, ConcurrentDictionary<string, string> tokens)
        {
            string header = r.Header("Authorization") ?? "";
            return header.StartsWith(scheme + " ") && tokens.ContainsKey(header.Substring(scheme.Length + 1));
        }

        private static Reply Unauthorized() => Reply.Json(new JObject { ["statusCode"] = "401", ["message"] = "Unauthorized" }.ToString(), 401);

        private static Reply AppAnswer(string status, string message, JToken data, int http = 200) =>
            Reply.Json(new JObject { ["responseId"] = Guid.NewGuid().ToString(), ["responseDate"] = Now(), ["statusCode"] = status, ["message"] = message, ["checkSum"] = null, ["data"] = data }.ToString(), http);

        private static string Now() => DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss");

        /// <summary>checkSum decodes, with the stored private key, to the lower-case SHA-256 hex of signed.</summary>
        internal static bool ChecksumValid(string signed, string checkSum)
        {
            string pem = StoredText("SyncBRITETORAppPrivateKey");
            if (pem == "" || string.IsNullOrEmpty(checkSum)) return false;
            string hash;
            using (SHA256 sha = SHA256.Create())
                hash = string.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(signed)).Select(b => b.ToString("x2")));
            return new WebUtils.RSA(pem, WebUtils.RSA_PEM.PEM_TYPE.PRIVATE).DecodeOrNull(checkSum) == hash;
        }

        /// <summary>The text stored compressed in MD.RPTTEMPS under C of Server.Database, or "".</summary>
        internal static string StoredText(string c)
        {
            List<object[]> rows = Server.Query("Select TEMPFILE From MD.RPTTEMPS Where C=?", c);
            string stored = rows.Count == 0 ? "" : rows[0][0] as string;
            return BosBase.BUtils.AyDeCompress(ref stored);
        }
    }
}

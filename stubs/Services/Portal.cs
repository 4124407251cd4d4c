// Stand-in for the Portal quota service (006 WebUtility.ESC's Portal calls): JSON REST with a
// Bearer token. Its data are its own state, which a test or a run sets: accounts (Users), quotas
// per customer and product (Quotas), vouchers and their status (Vouchers) and PINs (Pins).
// - POST /portal/auth {username,password}: "01-001-00" with data.token, else "01-001-01".
// - POST /portal/quota/check: per product, the remaining quota (total less the quantities of the
//   purchases put so far) and quotaCheck = qty within it: "02-002-00" with data and qhm. 003 EvvaVio
//   names the customer britetorId and the products prdList of {productId, quantity}.
// - PUT /portal/data: stores a purchase under refId (op I new, U existing): "02-003-00". 003 EvvaVio names
//   them batch and opName.
// - DELETE /portal/data?refId=: removes it: "02-004-00".
// - PUT /portal/voucher: sets a known voucher's status unless it is used (3) or cancelled (0): "02-006-00".
// - POST /portal/pin {britetorId,pin}: "01-004-00"; wrong "01-004-01"; locked after three wrong "01-004-02";
//   no PIN registered "01-004-03".
using System;
using System.Collections.Concurrent;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public sealed class PortalQuota
    {
        public long QuotaId;
        public decimal Total;
    }

    public static class Portal
    {
        public static readonly ConcurrentDictionary<string, string> Users = new ConcurrentDictionary<string, string>();
        /// <summary>Quotas by "custCode|productCode".</summary>
        public static readonly ConcurrentDictionary<string, PortalQuota> Quotas = new ConcurrentDictionary<string, PortalQuota>();
        public static readonly ConcurrentDictionary<long, JObject> Purchases = new ConcurrentDictionary<long, JObject>();
        public static readonly ConcurrentDictionary<long, int> Vouchers = new ConcurrentDictionary<long, int>();
        public static readonly ConcurrentDictionary<string, string> Pins = new ConcurrentDictionary<string, string>();
        private static readonly ConcurrentDictionary<string, int> PinFailures = new ConcurrentDictionary<string, int>();
        private static readonly ConcurrentDictionary<string, bool> Tokens = new ConcurrentDictionary<string, bool>();

        [Route("POST", "/portal/auth")]
        public static Reply Auth(Request r)
        {
            JObject q = JObject.Parse(r.Body);
            if (!Users.TryGetValue((string)q["username"] ?? "", out string pwd) || pwd != (string)q["password"])
                return Answer("01-001-01", "Sai tên đăng nhập hoặc mật khẩu", null, 401);
            string token = Guid.NewGuid().ToString("N");
            Tokens[token] = true;
            return Answer("01-001-00", "OK", new JObject { ["token"] = token });
        }

        [Route("POST", "/portal/quota/check")]
        public static Reply CheckQuota(Request r)
        {
            if (!Authorized(r)) return Unauthorized();
            JObject q = JObject.Parse(r.Body);
            string cust = (string)(q["custCode"] ?? q["britetorId"]);
            if (!Quotas.Keys.Any(k => k.StartsWith(cust + "|"))) return Answer("02-002-01", "Khách hàng không có hạn mức: " + cust, null);
            var data = new JArray();
            var limits = new JArray();
            foreach (JObject p in q["productList"] ?? q["prdList"])
            {
                string code = (string)(p["productCode"] ?? p["productId"]);
                Quotas.TryGetValue(cust + "|" + code, out PortalQuota quota);
                decimal remain = quota == null ? 0 : quota.Total - Used(cust, code);
                JObject prd = (JObject)p.DeepClone();
                prd["qty"] = p["qty"] ?? p["quantity"];
                prd["quotaId"] = quota?.QuotaId ?? 0;
                prd["custQuotaId"] = quota?.QuotaId ?? 0;
                prd["totalRemain"] = remain;
                prd["quotaCheck"] = quota != null && (decimal)prd["qty"] <= remain;
                data.Add(prd);
                limits.Add(new JObject { ["i"] = quota?.QuotaId ?? 0, ["c"] = code, ["n"] = p["productName"], ["qty"] = remain });
            }
            var res = new JObject { ["code"] = "02-002-00", ["message"] = "OK", ["data"] = data };
            res["qhm"] = new JObject
            {
                ["custQuotaId"] = data.Count > 0 ? data[0]["custQuotaId"] : 0,
                ["britetorIdOfPointCust"] = cust,
                ["qtyCredit"] = data.Sum(p => (decimal)p["qty"]),
                ["amtCredit"] = data.Sum(p => (decimal)p["amount"]),
                ["PQtyLimit"] = limits
            };
            return Reply.Json(res.ToString());
        }

        [Route("PUT", "/portal/data")]
        public static Reply Put(Request r)
        {
            if (!Authorized(r)) return Unauthorized();
            JObject q = JObject.Parse(r.Body);
            long refId = (long)(q["refId"] ?? q["batch"]);
            string op = (string)(q["op"] ?? q["opName"]);
            if (op == "I" && !Purchases.TryAdd(refId, q)) return Answer("02-003-01", "Giao dịch đã có: " + refId, null);
            if (op == "U")
            {
                if (!Purchases.ContainsKey(refId)) return Answer("02-003-02", "Không có giao dịch: " + refId, null);
                Purchases[refId] = q;
            }
            else if (op != "I") return Answer("02-003-03", "op không hợp lệ: " + op, null);
            return Answer("02-003-00", "OK", null);
        }

        [Route("DELETE", "/portal/data")]
        public static Reply Delete(Request r)
        {
            if (!Authorized(r)) return Unauthorized();
            return long.TryParse(r.Query("refId"), out long refId) && Purchases.TryRemove(refId, out _)
                ? Answer("02-004-00", "OK", null)
                : Answer("02-004-01", "Không có giao dịch: " + r.Query("refId"), null);
        }

        [Route("PUT", "/portal/voucher")]
        public static Reply Voucher(Request r)
        {
            if (!Authorized(r)) return Unauthorized();
            JObject q = JObject.Parse(r.Body);
            long id = (long)q["voucherId"];
            if (!Vouchers.TryGetValue(id, out int status)) return Answer("02-006-01", "Không có voucher: " + id, null);
            if (status == 0 || status == 3) return Answer("02-006-02", "Voucher đã hủy hoặc đã dùng: " + id, null);
            Vouchers[id] = (int)q["status"];
            return Answer("02-006-00", "OK", null);
        }

        [Route("POST", "/portal/pin")]
        public static Reply Pin(Request r)
        {
            if (!Authorized(r)) return Unauthorized();
            JObject q = JObject.Parse(r.Body);
            string id = (string)q["britetorId"] ?? "";
            if (!Pins.TryGetValue(id, out string pin)) return Answer("01-004-03", "Khách chưa đăng ký PIN", null);
            if (PinFailures.TryGetValue(id, out int failures) && failures >= 3) return Answer("01-004-02", "PIN đã bị khóa", null);
            if (pin == (string)q["pin"])
            {
                PinFailures.TryRemove(id, out _);
                return Answer("01-004-00", "OK", null);
            }
            PinFailures[id] = failures + 1;
            return Answer("01-004-01", "Sai PIN", null);
        }

        private static decimal Used(string cust, string code) =>
            Purchases.Values.Where(p => (string)p["custCode"] == cust)
                .SelectMany(p => p["productList"]).Where(p => (string)p["productCode"] == code).Sum(p => (decimal)p["qty"]);

        private static bool Authorized(Request r)
        {
            string h = r.Header("Authorization") ?? "";
            return h.StartsWith("Bearer ") && Tokens.ContainsKey(h.Substring(7));
        }

        private static Reply Unauthorized() => Answer("01-002-01", "Token không hợp lệ", null, 401);

        private static Reply Answer(string code, string message, JToken data, int status = 200) =>
            Reply.Json(new JObject { ["code"] = code, ["message"] = message, ["data"] = data }.ToString(), status);
    }
}

// Stand-in for the bank's e-receipt service (003 EvvaVio.Utils.CommonService.SendHdBankEReceipt).
// - POST /ereceipt/token with a JSON account {username, password} checked against Accounts:
//   {"access_token"}, else 401 {"code":"01"}.
// - POST /ereceipt with "Authorization: Bearer <token>" (a token it issued, else 401) and the receipt
//   (camelCase fields of 003 Model.Requests.EReceipt). dataSignature must decode, with the service's
//   PEM private key SecretKey (set by a test or a run), to txnId|totalAmount ("0.##", invariant):
//   then the receipt is kept in Receipts under txnId with the next receipt number it issues and the
//   answer is {"code":"00","message":"OK","receiptNo"}; a txnId already kept: "03"; a bad signature: "02".
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class EReceipt
    {
        /// <summary>Accounts: username -> password.</summary>
        public static readonly ConcurrentDictionary<string, string> Accounts = new ConcurrentDictionary<string, string>();
        /// <summary>The PEM private key that the signatures decode with.</summary>
        public static string SecretKey;
        /// <summary>Receipts taken, by txnId, each with its receiptNo.</summary>
        public static readonly ConcurrentDictionary<string, JObject> Receipts = new ConcurrentDictionary<string, JObject>();
        private static readonly ConcurrentDictionary<string, string> Tokens = new ConcurrentDictionary<string, string>();
        private static long lastReceiptNo;

        [Route("POST", "/ereceipt/token")]
        public static Reply Token(Request r)
        {
            JObject a = JObject.Parse(r.Body);
            if (!Accounts.TryGetValue((string)a["username"] ?? "", out string pwd) || pwd != (string)a["password"])
                return Reply.Json(Answer("01", "Sai tài khoản hoặc mật khẩu").ToString(), 401);
            string token = Guid.NewGuid().ToString("N");
            Tokens[token] = (string)a["username"];
            return Reply.Json(new JObject { ["access_token"] = token }.ToString());
        }

        [Route("POST", "/ereceipt")]
        public static Reply Send(Request r)
        {
            string auth = r.Header("Authorization") ?? "";
            if (!auth.StartsWith("Bearer ") || !Tokens.ContainsKey(auth.Substring(7)))
                return Reply.Json(Answer("01", "Token không hợp lệ").ToString(), 401);
            JObject q;
            using (var reader = new JsonTextReader(new StringReader(r.Body)) { FloatParseHandling = FloatParseHandling.Decimal, DateParseHandling = DateParseHandling.None })
                q = JObject.Load(reader);
            string txnId = (string)q["txnId"] ?? "";
            string signed = txnId + "|" + ((decimal?)q["totalAmount"] ?? 0).ToString("0.##", CultureInfo.InvariantCulture);
            if (string.IsNullOrEmpty(SecretKey) || new WebUtils.RSA(SecretKey).DecodeOrNull((string)q["dataSignature"]) != signed)
                return Reply.Json(Answer("02", "Chữ ký không hợp lệ").ToString());
            lock (Receipts)
            {
                if (Receipts.ContainsKey(txnId)) return Reply.Json(Answer("03", "Giao dịch " + txnId + " đã có hoá đơn").ToString());
                q["receiptNo"] = ++lastReceiptNo;
                Receipts[txnId] = q;
            }
            JObject ok = Answer("00", "OK");
            ok["receiptNo"] = q["receiptNo"];
            return Reply.Json(ok.ToString());
        }

        private static JObject Answer(string code, string message) => new JObject { ["code"] = code, ["message"] = message };
    }
}

// Stand-in for the ESC credit service (006 WebUtility.ESC): its form protocol answering
// "$OK:<value>$" or "$ERR<code>$ message", and the JSON credit check CUSTARCHECK.
// - Handshake (COMPANYID, POSID, TKSK): TKSK must be the MD5 of "<POS.C>_<POS.K1>" from the POS table;
//   the answer is a new session key (MKSK).
// - Transaction (OPNAME=T, OPTYPE I/U, TranB, TranLines "I;Cust;CArea;RefI;waterID;I1..I10;Amt;DispAmt||…",
//   or I1..I12 as 013 SaveTR sends them,
//   OrderI, CreditI) needs a key issued to that POS; it is kept in Transactions (one per company/POS/batch).
// - ARTOTAL, ARDUEDATE, ARQTY (P=) and ARQTYGRP answer from the company's posted lines of Cust and CArea up to TranD,
//   each less the lines posted against it (RefI): the amount owed (DispAmt); the oldest line past its due date (I10) plus
//   CGraceperiod days as "D||due||amount||N" or nothing; the quantity (I6) owed, of product (waterID) P if given;
//   "product:quantity" pairs joined by ';' (the caller sums them by the products' groups).
// - CUSTARCHECK finds the customer's contract in v_Cust2POS (customer by v_Customer.PLXID, POS by POS.C,
//   date in range, role = CreditArea when given) and checks the lines' total against the contract's
//   limit in CreditLimits less what posted transactions already use. 003 EvvaVio posts it with ?type=1
//   as the form body "=<json>" of its own names (escUsr, escPwd, britetorId, posId, txDate, listProduct[].Amount).
// Accounts (Users) and limits (CreditLimits) are the service's own data: a test or a run sets them.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public sealed class EscTransaction
    {
        public string Company, Pos, OpType, TCode, OrderI, CreditI, N;
        public long Batch, D;
        public List<string[]> Lines = new List<string[]>();
        public decimal Amount => Lines.Sum(l => Esc.Number(l[l.Length - 2]));
    }

    public static class Esc
    {
        public static readonly ConcurrentDictionary<string, string> Users = new ConcurrentDictionary<string, string>();
        public static readonly ConcurrentDictionary<string, decimal> CreditLimits = new ConcurrentDictionary<string, decimal>();
        public static readonly ConcurrentDictionary<string, EscTransaction> Transactions = new ConcurrentDictionary<string, EscTransaction>();
        private static readonly ConcurrentDictionary<string, string> Sessions = new ConcurrentDictionary<string, string>();

        private static readonly int[] LineFields = { 17, 19 };

        [Route("POST", "/esc")]
        public static Reply Form(Request r)
        {
            NameValueCollection f = HttpUtility.ParseQueryString(r.Body ?? "");
            string company = f["COMPANYID"], pos = f["POSID"];
            if (string.IsNullOrEmpty(company) || string.IsNullOrEmpty(pos)) return Err("100", "Thiếu COMPANYID/POSID");
            if (f["OPNAME"] == null)
            {
                List<object[]> rows = Server.Query("Select K1 From POS Where C=?", pos);
                if (rows.Count == 0 || Md5(pos + "_" + rows[0][0]) != f["TKSK"]) return Err("301", "TKSK không hợp lệ");
                string key = Guid.NewGuid().ToString("N");
                Sessions[key] = company + "|" + pos;
                return Reply.Text("$OK:" + key + "$");
            }
            if (f["MKSK"] == null || !Sessions.TryGetValue(f["MKSK"], out string owner) || owner != company + "|" + pos) return Err("302", "MKSK không hợp lệ");
            if (f["OPNAME"] != "T") return Ar(company, f);
            if (!long.TryParse(f["TranB"], out long batch)) return Err("401", "TranB không hợp lệ");
            long.TryParse(f["TranD"], out long date);
            var tr = new EscTransaction { Company = company, Pos = pos, Batch = batch, D = date, N = f["TranN"], OpType = f["OPTYPE"], TCode = f["TCode"], OrderI = f["OrderI"], CreditI = f["CreditI"] };
            foreach (string line in (f["TranLines"] ?? "").Split(new[] { "||" }, StringSplitOptions.None))
            {
                string[] fields = line.Split(';');
                if (!LineFields.Contains(fields.Length) || !decimal.TryParse(fields[fields.Length - 2], NumberStyles.Float, CultureInfo.InvariantCulture, out _))
                    return Err("402", "Dòng giao dịch sai định dạng: " + line);
                tr.Lines.Add(fields);
            }
            string id = company + "|" + pos + "|" + batch;
            if (tr.OpType == "I" && !Transactions.TryAdd(id, tr)) return Err("403", "Giao dịch đã có: " + batch);
            if (tr.OpType == "U")
            {
                if (!Transactions.ContainsKey(id)) return Err("404", "Không có giao dịch để sửa: " + batch);
                Transactions[id] = tr;
            }
            else if (tr.OpType != "I") return Err("400", "OPTYPE không hỗ trợ: " + tr.OpType);
            return Reply.Text("$OK:" + tr.Lines.Count + "$");
        }

        private static Reply Ar(string company, NameValueCollection f)
        {
            if (!long.TryParse(f["TranD"], out long date)) return Err("401", "TranD không hợp lệ");
            var posted = Transactions.Values.Where(t => t.Company == company && t.D <= date).SelectMany(t => t.Lines.Select(l => new { t, l })).ToList();
            ILookup<string, decimal> paid = posted.Where(p => p.l[3] != "" && p.l[3] != "0").ToLookup(p => p.l[3], p => Number(p.l[p.l.Length - 1]));
            var owed = posted.Where(p => (p.l[3] == "" || p.l[3] == "0") && p.l[1] == f["Cust"] && Number(p.l[2]) == Number(f["CArea"]))
                .Select(p => new { p.t, p.l, Due = Number(p.l[p.l.Length - 1]) - paid[p.l[0]].Sum() }).Where(p => p.Due > 0).ToList();
            switch (f["OPNAME"])
            {
                case "ARTOTAL":
                    return Ok(Text(owed.Sum(p => p.Due)));
                case "ARDUEDATE":
                    long before = Packed(Day(date).AddDays(-(double)Number(f["CGraceperiod"])));
                    var late = owed.Where(p => p.l[14] != "" && Number(p.l[14]) < before).OrderBy(p => p.t.D).FirstOrDefault();
                    return Ok(late == null ? "" : late.t.D + "||" + late.l[14] + "||" + Text(late.Due) + "||" + late.t.N);
                case "ARQTY":
                    return Ok(Text(owed.Where(p => f["P"] == null || p.l[4] == f["P"]).Sum(p => Number(p.l[10]))));
                case "ARQTYGRP":
                    return Ok(string.Join(";", owed.Where(p => p.l[4] != "").GroupBy(p => p.l[4]).Select(g => g.Key + ":" + Text(g.Sum(p => Number(p.l[10]))))));
            }
            return Err("400", "OPNAME không hỗ trợ: " + f["OPNAME"]);
        }

        [Route("POST", "/esc/custarcheck")]
        public static Reply CustARCheck(Request r)
        {
            JObject q = r.Query("type") == "1" ? CustARCheckForm(r.Body) : JObject.Parse(r.Body);
            if (!Users.TryGetValue((string)q["authUsr"] ?? "", out string pwd) || pwd != (string)q["AuthPwd"])
                return Reply.Json(Check("1", "Sai tài khoản xác thực ESC").ToString());
            string area = (string)q["CreditArea"] ?? "";
            long.TryParse((string)q["TRXDate"], out long date);
            List<object[]> rows = Server.Query("Select CP.I, CP.Role From v_Cust2POS CP Inner Join v_Customer C On CP.Cust=C.I Inner Join POS On CP.POS=POS.I "
                + "Where C.PLXID=? And POS.C=? And CP.DateFrom<=? And CP.DateTo+86399>=? And (?='' Or ?='-1' Or CP.Role=?) Order By CP.I",
                (string)q["PLXID"], (string)q["POSCode"], date, date, area, area, area);
            if (rows.Count == 0) return Reply.Json(Check("2", "Khách không có hợp đồng hiệu lực").ToString());
            string contract = Convert.ToString(rows[0][0], CultureInfo.InvariantCulture);
            if (!CreditLimits.TryGetValue(contract, out decimal limit)) return Reply.Json(Check("3", "Hợp đồng chưa có hạn mức: " + contract).ToString());
            decimal used = Transactions.Values.Where(t => t.OrderI == contract).Sum(t => t.Amount);
            decimal amount = (q["TRXLines"] as JArray ?? new JArray()).Sum(l => Number((string)l["SubTotal"]));
            JObject res = Check(used + amount > limit ? "4" : "0", used + amount > limit ? "Vượt hạn mức công nợ" : "OK");
            res["ContractI"] = contract;
            res["CreditArea"] = Convert.ToString(rows[0][1], CultureInfo.InvariantCulture);
            res["CLimit"] = limit;
            res["CUsed"] = used;
            return Reply.Json(res.ToString());
        }

        /// <summary>003's form "=<json>" under the names of the JSON request.</summary>
        private static JObject CustARCheckForm(string body)
        {
            JObject f = JObject.Parse(HttpUtility.UrlDecode(body.Substring(body.IndexOf('=') + 1)));
            return new JObject
            {
                ["authUsr"] = f["escUsr"], ["AuthPwd"] = f["escPwd"], ["PLXID"] = f["britetorId"], ["POSCode"] = f["posId"], ["TRXDate"] = f["txDate"],
                ["TRXLines"] = new JArray(f["listProduct"].Select(l => new JObject { ["SubTotal"] = l["Amount"] }))
            };
        }

        private static JObject Check(string status, string description) =>
            new JObject { ["ResponseStatus"] = status, ["StatusDescription"] = description };

        private static Reply Err(string code, string msg) => Reply.Text("$ERR" + code + "$ " + msg);

        private static Reply Ok(string value) => Reply.Text("$OK:" + value + "$");

        private static string Text(decimal d) => d.ToString("0.######", CultureInfo.InvariantCulture);

        // The product's packed date-time (JALBEZA localsetting: (year-1976)*Yfactor + month*MFactor + day*DFactor + seconds), to the day.
        private static DateTime Day(long v) => new DateTime((int)(v / 35942400) + 1976, (int)(v % 35942400 / 2764800), (int)(v % 2764800 / 86400));

        private static long Packed(DateTime d) => (d.Year - 1976) * 35942400L + d.Month * 2764800L + d.Day * 86400L;

        internal static decimal Number(string s) =>
            decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out decimal d) ? d : 0;

        private static string Md5(string s) =>
            string.Concat(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(s)).Select(b => b.ToString("x2")));
    }
}

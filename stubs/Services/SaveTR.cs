// Stand-in for the ESC credit service as 013 SaveTR speaks it: the form protocol of Esc.cs, whose
// transaction lines (OPNAME=T) carry 013's twelve values i1..i12 ("I;Cust;CArea;RefI;waterID;I1..I12;Amt;DispAmt").
// The handshake and the transaction go to Esc.Form, which keeps the transactions of 006's ten values,
// so i11 and i12 are dropped on the way.
using System;
using System.Collections.Specialized;
using System.Linq;
using System.Web;

namespace ServicesStandIn
{
    internal static class SaveTR
    {
        [Route("POST", "/savetr/esc")]
        public static Reply Esc(Request r)
        {
            NameValueCollection f = HttpUtility.ParseQueryString(r.Body ?? "");
            if (f["OPNAME"] != "T" || f["TranLines"] == null) return ServicesStandIn.Esc.Form(r);
            f["TranLines"] = string.Join("||", f["TranLines"].Split(new[] { "||" }, StringSplitOptions.None).Select(line =>
            {
                string[] v = line.Split(';');
                return v.Length == 19 ? string.Join(";", v.Take(15).Concat(v.Skip(17))) : line;
            }));
            string body = string.Join("&", f.AllKeys.Select(k => k + "=" + HttpUtility.UrlEncode(f[k])));
            return ServicesStandIn.Esc.Form(new Request { Method = r.Method, Path = r.Path, Body = body, Raw = r.Raw });
        }
    }
}

// Stand-in for the tax-number lookups that 003 EvvaVio's GetTaxCode asks when the station's sales
// history has none. Payers are the service's own data, which a test or a run sets (Payers).
// - POST /tax/zaltalio: the loyalty ID service reached through the back office (MD.SysParams
//   KTM_BRITETOR_URL_GET_PLXID_VIA_ZALTALIO), a form of comcode, posc, searchname (gettax or getqhns)
//   and reqstr (JSON with idNumber): the payer of that tax number (gettax) or budget code (getqhns),
//   as the ID service answers a customer, statusCode "00"; none (or no comcode/posc): "01".
// - GET /tax?taxCode=&companyCode=: the central tax service (MD.SysParams STATION_GET_TAX_URL): code
//   "00-001-00" with the payers whose tax number starts with taxCode; none (or no companyCode): "00-001-01".
using System.Collections.Concurrent;
using System.Linq;
using System.Web;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public sealed class TaxPayer
    {
        public string Name, Address, Email, Qhns;
    }

    public static class Tax
    {
        /// <summary>The payers by tax number.</summary>
        public static readonly ConcurrentDictionary<string, TaxPayer> Payers = new ConcurrentDictionary<string, TaxPayer>();

        [Route("POST", "/tax/zaltalio")]
        public static Reply ViaZaltalio(Request r)
        {
            var form = HttpUtility.ParseQueryString(r.Body ?? "");
            string id = (string)JObject.Parse(form["reqstr"] ?? "{}")["idNumber"] ?? "";
            bool qhns = form["searchname"] == "getqhns";
            var found = Payers.FirstOrDefault(p => qhns ? p.Value.Qhns == id : p.Key == id);
            if (string.IsNullOrEmpty(form["comcode"]) || string.IsNullOrEmpty(form["posc"]) || found.Value == null)
                return Reply.Json(new JObject { ["statusCode"] = "01", ["message"] = "Không tìm thấy " + id }.ToString());
            return Reply.Json(new JObject { ["statusCode"] = "00", ["message"] = "OK", ["taxNumber"] = found.Key, ["orgName"] = found.Value.Name, ["address"] = found.Value.Address }.ToString());
        }

        [Route("GET", "/tax")]
        public static Reply Central(Request r)
        {
            string code = r.Query("taxCode") ?? "";
            var data = new JArray(Payers.Where(p => code != "" && p.Key.StartsWith(code)).OrderBy(p => p.Key).Select(p => new JObject
            {
                ["taxNumber"] = p.Key, ["orgName"] = p.Value.Name, ["address"] = p.Value.Address, ["emailAddress"] = p.Value.Email, ["qhns"] = p.Value.Qhns
            }));
            if (string.IsNullOrEmpty(r.Query("companyCode")) || data.Count == 0)
                return Reply.Json(new JObject { ["code"] = "00-001-01", ["message"] = "Không tìm thấy mã số thuế " + code }.ToString());
            return Reply.Json(new JObject { ["code"] = "00-001-00", ["message"] = "OK", ["data"] = data }.ToString());
        }
    }
}

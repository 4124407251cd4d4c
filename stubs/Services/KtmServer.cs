// Stand-in for the KTM configuration server that a RetailOil station calls at its start (003
// EvvaVio.Config.ConfigurationProject.GetConfigurationFromServer). POST /ktm/config with JSON
// {eserial, pserial}, each the RSA encoding (WebUtils.RSA.Encode, the station's PublicKey) of the
// device's serial: both are decoded with the server's PEM private key PrivateKey (set by a test or
// a run), and the station it holds under exactly "eserial|pserial" in Stations (003
// Model.Configuration.StationConfig's shape) is answered as {"Code":"00","Message":"OK","Data"}.
// A device binding: other serials, or input that does not decode, are always refused with
// {"Code":"01","Message":"Thiết bị chưa được đăng ký","Data":null}.
using System.Collections.Concurrent;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class KtmServer
    {
        /// <summary>The PEM private key matching the stations' PublicKey.</summary>
        public static string PrivateKey;
        /// <summary>Registered stations: "eserial|pserial" -> station config.</summary>
        public static readonly ConcurrentDictionary<string, JObject> Stations = new ConcurrentDictionary<string, JObject>();

        [Route("POST", "/ktm/config")]
        public static Reply Config(Request r)
        {
            JObject q = null;
            try { q = JObject.Parse(r.Body); } catch (JsonException) { }
            string eserial = Decode(q?["eserial"]?.ToString()), pserial = Decode(q?["pserial"]?.ToString());
            if (eserial == null || pserial == null || !Stations.TryGetValue(eserial + "|" + pserial, out JObject station))
                return Reply.Json(new JObject { ["Code"] = "01", ["Message"] = "Thiết bị chưa được đăng ký", ["Data"] = null }.ToString());
            return Reply.Json(new JObject { ["Code"] = "00", ["Message"] = "OK", ["Data"] = station.DeepClone() }.ToString());
        }

        private static string Decode(string secret) =>
            string.IsNullOrEmpty(PrivateKey) ? null : new WebUtils.RSA(PrivateKey, WebUtils.RSA_PEM.PEM_TYPE.PRIVATE).DecodeOrNull(secret);
    }
}

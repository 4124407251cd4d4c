// Stand-in for the loyalty app's vehicle-type service (015 Utils.GetVehicleTypeFromBRITETOR):
// POST /app/vehicle-type with a Bearer token and JSON { requestId, requestDate, britetorId,
// licensePlate, checkSum }. checkSum must decode, with the app's private key (MD.RPTTEMPS
// 'SyncBRITETORAppPrivateKey' of Server.Database, compressed PEM), to the SHA-256 hex of
// "requestId|requestDate|britetorId|licensePlate|key", key being MD.RPTTEMPS
// 'KTM_BRITETOR_SCKEY_GEN' (compressed). It answers statusCode "00" and the vehicleType that the
// service's own register (Vehicles, plate -> type) holds, "01" for an unknown plate, "02" for a
// bad checkSum.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class VehicleType
    {
        /// <summary>The register: plate (letters and digits only) -> vehicle type (1 car, 2 motorbike).</summary>
        public static readonly ConcurrentDictionary<string, int> Vehicles = new ConcurrentDictionary<string, int>();

        [Route("POST", "/app/vehicle-type")]
        public static Reply Find(Request r)
        {
            if (!(r.Header("Authorization") ?? "").StartsWith("Bearer ") || r.Header("Authorization").Length <= 7)
                return Reply.Json(new JObject { ["statusCode"] = "401", ["message"] = "Unauthorized" }.ToString(), 401);
            JObject q = JObject.Parse(r.Body);
            string plate = (string)q["licensePlate"] ?? "";
            if (!ChecksumValid(string.Join("|", (string)q["requestId"], (string)q["requestDate"], (string)q["britetorId"], plate), (string)q["checkSum"]))
                return Reply.Json(new JObject { ["statusCode"] = "02", ["message"] = "checkSum invalid" }.ToString());
            return Vehicles.TryGetValue(plate, out int type)
                ? Reply.Json(new JObject { ["statusCode"] = "00", ["message"] = "OK", ["vehicleType"] = type }.ToString())
                : Reply.Json(new JObject { ["statusCode"] = "01", ["message"] = "vehicle " + plate + " not found" }.ToString());
        }

        private static bool ChecksumValid(string signed, string checkSum)
        {
            ADODB.Connection conn = Server.OpenDatabase();
            var rs = new ADODB.Recordset { ActiveConnection = conn };
            rs.Open("Select C, TEMPFILE From MD.RPTTEMPS Where C In ('SyncBRITETORAppPrivateKey', 'KTM_BRITETOR_SCKEY_GEN')");
            string pem = "", key = "";
            for (; !rs.EOF; rs.MoveNext())
            {
                string text = rs.Fields[1].Value as string;
                if ((string)rs.Fields[0].Value == "KTM_BRITETOR_SCKEY_GEN") key = BosBase.BUtils.AyDeCompress(ref text);
                else pem = BosBase.BUtils.AyDeCompress(ref text);
            }
            rs.Close();
            conn.Close();
            if (pem == "" || string.IsNullOrEmpty(checkSum)) return false;
            string hash;
            using (SHA256 sha = SHA256.Create())
                hash = string.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(signed + "|" + key)).Select(b => b.ToString("x2")));
            return new WebUtils.RSA(pem, WebUtils.RSA_PEM.PEM_TYPE.PRIVATE).DecodeOrNull(checkSum) == hash;
        }
    }
}

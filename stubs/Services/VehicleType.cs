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
            string signed = string.Join("|", (string)q["requestId"], (string)q["requestDate"], (string)q["britetorId"], plate, Loyalty.StoredText("KTM_BRITETOR_SCKEY_GEN"));
            if (!Loyalty.ChecksumValid(signed, (string)q["checkSum"]))
                return Reply.Json(new JObject { ["statusCode"] = "02", ["message"] = "checkSum invalid" }.ToString());
            return Vehicles.TryGetValue(plate, out int type)
                ? Reply.Json(new JObject { ["statusCode"] = "00", ["message"] = "OK", ["vehicleType"] = type }.ToString())
                : Reply.Json(new JObject { ["statusCode"] = "01", ["message"] = "vehicle " + plate + " not found" }.ToString());
        }
    }
}

// Stand-in for the station-IP report (003 EvvaVio.Config.ConfigurationProject.UpdateStationIp, URL
// from the app setting UpdateIpZaltalioStationUrl): POST /station/ip with JSON {ip, ContractCode,
// StationCode} (the caller's HttpCall sends the names camelCased; they are read ignoring case) keeps
// the last report of each station in Reports and answers {"code":"00"}; no StationCode: 400.
using System;
using System.Collections.Concurrent;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class StationIp
    {
        /// <summary>The last report of each station, by StationCode.</summary>
        public static readonly ConcurrentDictionary<string, JObject> Reports = new ConcurrentDictionary<string, JObject>();

        [Route("POST", "/station/ip")]
        public static Reply Report(Request r)
        {
            JObject q = JObject.Parse(r.Body);
            string station = (string)q.GetValue("StationCode", StringComparison.OrdinalIgnoreCase);
            if (string.IsNullOrEmpty(station))
                return Reply.Json(new JObject { ["code"] = "01", ["message"] = "StationCode is required" }.ToString(), 400);
            Reports[station] = q;
            return Reply.Json(new JObject { ["code"] = "00" }.ToString());
        }
    }
}

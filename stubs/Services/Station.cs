// Stand-in for the back-office (Zaltalio) web server's station-config page that 004
// Common.Utilities.DBUtils.createDbConfig(json, ipAgas) downloads at the station service's start:
// GET /EUInfo.aspx answers, as text, BosBase.BUtils.AyCompress of the JSON of the station config it
// holds (Config, in the shape of Common.Model.DbConfig with its KTMConfig object). A test sets
// Config; a run loads it from the JSON file named by the third argument of ServicesStandIn.exe.
// No config held: 404.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class Station
    {
        /// <summary>The station config the page serves (DbConfig's shape), or null for none.</summary>
        public static JObject Config;

        [Route("GET", "/EUInfo.aspx")]
        public static Reply EUInfo(Request r)
        {
            JObject config = Config;
            return config == null ? Reply.Text("No station config held", 404)
                                  : Reply.Text(BosBase.BUtils.AyCompress(config.ToString(Formatting.None)));
        }
    }
}

using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// An order as the order service returns it; its fields are kept as they come and written back
    /// unchanged.
    /// </summary>
    public class OrderInfo
    {
        [JsonExtensionData]
        public IDictionary<string, JToken> Fields { get; set; } = new Dictionary<string, JToken>();
    }
}

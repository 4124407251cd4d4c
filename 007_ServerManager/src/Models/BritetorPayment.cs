using System.Collections.Generic;
using Newtonsoft.Json;

namespace ServerManager.Models
{
    /// <summary>
    /// 014 PLXID's loyalty payment, its products as this part's Product.
    /// </summary>
    public class BritetorPayment : PLXID.BritetorPayment
    {
        [JsonProperty("products")]
        public new List<Product> Products { get; set; }
    }
}

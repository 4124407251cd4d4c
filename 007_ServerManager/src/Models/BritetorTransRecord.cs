using Newtonsoft.Json;

namespace ServerManager.Models
{
    /// <summary>
    /// 014 PLXID's transaction record with the payment's sub-type, POS terminal and reference, and the customer search (SearchType 5: by card number).
    /// </summary>
    public class BritetorTransRecord : PLXID.BritetorTransRecord
    {
        [JsonProperty("transSubType")]
        public int TransSubType { get; set; }

        [JsonProperty("posId")]
        public string PosID { get; set; }

        [JsonProperty("posRefNum")]
        public string PosRefNum { get; set; }

        [JsonProperty("searchType")]
        public int? SearchType { get; set; }

        [JsonProperty("searchValue")]
        public string SearchValue { get; set; }

        [JsonProperty("cardNo")]
        public string CardNo { get; set; }
    }
}

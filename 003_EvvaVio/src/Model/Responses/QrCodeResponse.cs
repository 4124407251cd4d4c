using Newtonsoft.Json;

namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// A created payment QR; Code "000" is success. The bank sends the QR as "qrCode", the payment
    /// hub as "qrString".
    /// </summary>
    public class QrCodeResponse
    {
        public string Code { get; set; }

        public string Message { get; set; }

        public string QrCode { get; set; }

        public string AccountNumber { get; set; }

        [JsonProperty("qrString")]
        private string QrString
        {
            set => QrCode = value;
        }
    }
}

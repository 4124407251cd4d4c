using EvvaVio.Model.Requests;
using Newtonsoft.Json.Linq;

namespace ServerManager.Models
{
    /// <summary>
    /// An e-receipt of a settled transaction for the bank's e-receipt service (003's EReceipt).
    /// </summary>
    public class EReceiptTran : EReceipt
    {
        public JObject ToJObjectRequest()
        {
            return JObject.FromObject(this);
        }
    }
}

using EvvaVio.Model.MasterData;

namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// Points for a transaction; without BritetorInfo the cached invoice details give the customer.
    /// </summary>
    public class LoyaltyData
    {
        public string TxnId { get; set; }

        public BritetorInfo BritetorInfo { get; set; }

        /// <summary>
        /// The licence plate.
        /// </summary>
        public string Vehicle { get; set; }
    }
}

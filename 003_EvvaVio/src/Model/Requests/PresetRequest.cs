using EvvaVio.Model.MasterData;

namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// A preset for a pump: an amount (or, with amount 0, a quantity) at the requested price;
    /// RealityPrice is the pump's actual price.
    /// </summary>
    public class PresetRequest
    {
        public long PumpId { get; set; }

        public double Amount { get; set; }

        public double Quantity { get; set; }

        public double Price { get; set; }

        public double RealityPrice { get; set; }

        public string OrderCode { get; set; }

        public string License { get; set; }

        public BritetorInfo BritetorInfo { get; set; }
    }
}

using System.Collections.Generic;
using EvvaVio.Enums;

namespace EvvaVio.Model.Configuration
{
    /// <summary>
    /// A pump (nozzle) of the station with its product and current price, and its live state: the
    /// preset it holds, the device using it and the controller's status.
    /// </summary>
    public class PumpConfig
    {
        public long PumpId { get; set; }

        public string PumpName { get; set; }

        public long ProductId { get; set; }

        public string ProductCode { get; set; }

        public string ProductName { get; set; }

        public string ProductColor { get; set; }

        /// <summary>
        /// The pump's number at the controller (Pump.TDHID).
        /// </summary>
        public long PumpNo { get; set; }

        /// <summary>
        /// Stays 0 when the product has no price.
        /// </summary>
        public double SalePrice { get; set; }

        /// <summary>
        /// The txnId of the preset the pump holds; null when none.
        /// </summary>
        public string TxnIdPreset { get; set; }

        public string DeviceUsing { get; set; }

        public PumpStatus PumpStatus { get; set; }

        /// <summary>
        /// The devices linked to the pump.
        /// </summary>
        public List<string> Devices { get; set; }

        public int AgasStatus { get; set; }

        public string AgasStatusDescription { get; set; }
    }
}

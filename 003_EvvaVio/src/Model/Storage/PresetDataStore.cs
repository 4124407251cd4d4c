using System;
using EvvaVio.Enums;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Transaction;
using VALLENEX.Model;

namespace EvvaVio.Model.Storage
{
    /// <summary>
    /// A pump's quota (preset) session: who opened it, the identified customer, the preset and
    /// the invoice details to issue when the pump reports the result.
    /// </summary>
    public class PresetDataStore
    {
        public long PumpId { get; set; }

        public string DeviceId { get; set; }

        public Guid ConnectionId { get; set; }

        /// <summary>
        /// The txnId of the preset sent to the pump.
        /// </summary>
        public string TxnId { get; set; }

        public string License { get; set; }

        public PumpState State { get; set; }

        /// <summary>
        /// When the preset started, in UTC.
        /// </summary>
        public DateTime StartTime { get; set; }

        public PresetRequest PresetRequest { get; set; }

        public BritetorInfo BritetorInfo { get; set; }

        public TaxInfo TaxInfo { get; set; }

        public VehicleInfo VehicleInfo { get; set; }

        public bool IsExportInvoice { get; set; }

        /// <summary>
        /// Portal's quota check for the customer.
        /// </summary>
        public AlsavoResponse QuotaData { get; set; }
    }
}

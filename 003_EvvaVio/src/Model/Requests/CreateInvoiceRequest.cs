using EvvaVio.Model.MasterData;
using EvvaVio.Model.Transaction;
using VALLENEX.Model;

namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// The buyer's details for the e-invoice of a transaction. TxnId is numeric.
    /// </summary>
    public class CreateInvoiceRequest
    {
        public string TxnId { get; set; }

        public TaxInfo TaxInfo { get; set; }

        public string BritetorId { get; set; }

        public string BritetorType { get; set; }

        public VehicleInfo VehicleInfo { get; set; }

        public BritetorInfo BritetorInfo { get; set; }

        /// <summary>
        /// The payment type whose discount HasPayment applies to.
        /// </summary>
        public int? PaymentType { get; set; }

        /// <summary>
        /// "YES" or "NO": whether the discount of PaymentType is taken.
        /// </summary>
        public string HasPayment { get; set; }
    }
}

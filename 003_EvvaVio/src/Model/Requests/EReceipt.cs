/*
 * Holds the fields of one e-receipt, with no logic of its own: ids, codes, types and the date are
 * strings, while money and quantity values are decimals, so the caller decides how each text field
 * is formatted.
 */
namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// An e-receipt for the bank's e-receipt service; the names are the service's own.
    /// </summary>
    public class EReceipt
    {
        public string paymentProcess { get; set; }

        public string tranType { get; set; }

        public string terminalId { get; set; }

        public string merchantId { get; set; }

        public string txnId { get; set; }

        public string britetorId { get; set; }

        public string licensePlate { get; set; }

        /// <summary>
        /// The date is a string rather than a DateTime, so its text goes out exactly as the caller
        /// formats it.
        /// </summary>
        public string tranDate { get; set; }

        public string workPeriodId { get; set; }

        public string product { get; set; }

        public string trace { get; set; }

        public string customerName { get; set; }

        public string identityId { get; set; }

        public string emailAddress { get; set; }

        public string foneNumber { get; set; }

        public string dataSignature { get; set; }

        /// <summary>
        /// Amounts, quantities and prices are decimal, which keeps exact base-ten values where a
        /// double would round them.
        /// </summary>
        public decimal totalAmount { get; set; }

        public decimal totalQuantity { get; set; }

        public decimal bonusQuantity { get; set; }

        public decimal retailUnitPrice { get; set; }

        public decimal revertAmount { get; set; }

        public string revertType { get; set; }

        public decimal bonusAmount { get; set; }

        public decimal quantity { get; set; }

        public decimal unitPrice { get; set; }

        public decimal amount { get; set; }
    }
}

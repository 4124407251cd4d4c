using System;

namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// A payment of a transaction as confirmed by the client or the bank.
    /// </summary>
    public class PaymentRequest
    {
        public string PaymentRequestId { get; set; }

        public string PaymentRefNumber { get; set; }

        public int PaymentType { get; set; }

        public double PaymentAmount { get; set; }

        public DateTime? PaymentDate { get; set; }

        public string CardHolderName { get; set; }

        public string ApprovalCode { get; set; }

        public string TxnId { get; set; }

        public string InvoiceNumber { get; set; }

        public string BankCode { get; set; }
    }
}

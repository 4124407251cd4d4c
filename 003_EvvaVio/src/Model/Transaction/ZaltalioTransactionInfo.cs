/*
 * Groups five string values with no behaviour: transaction id, batch, code, creator and invoice
 * number.
 */
namespace EvvaVio.Model.Transaction
{
    public class ZaltalioTransactionInfo
    {
        public string TxnId { get; set; }

        public string Batch { get; set; }

        public string TransactionCode { get; set; }

        public string UserCreate { get; set; }

        public string InvoiceNumber { get; set; }
    }
}

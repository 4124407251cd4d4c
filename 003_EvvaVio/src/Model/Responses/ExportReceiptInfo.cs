using EvvaVio.Enums;

namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// The sale document and e-invoice of a transaction: InvoiceCode is "seri|pattern", TrName the
    /// document number, Batch its batch.
    /// </summary>
    public class ExportReceiptInfo
    {
        public string TxnId { get; set; }

        public ReceiptExportEnums Status { get; set; }

        public string InvoiceCode { get; set; }

        public string InvoiceNumber { get; set; }

        public string CustomerName { get; set; }

        public string TaxNumber { get; set; }

        public string CustomerAddress { get; set; }

        public string CustomerPhone { get; set; }

        public string CustomerEmail { get; set; }

        public string Batch { get; set; }

        public string TrName { get; set; }

        public long SrcId { get; set; }

        public long I { get; set; }
    }
}

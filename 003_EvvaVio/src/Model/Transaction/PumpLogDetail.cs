using EvvaVio.Enums;
using VALLENEX.Model;

namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// One payment line of a transaction (a PayLog row with its UnitLog, or a line of an order's sale
    /// document), ready to become a line of a sale document and e-invoice.
    /// </summary>
    public class PumpLogDetail : PrZaltalio
    {
        public string PosId { get; set; }

        public string WshiftId { get; set; }

        public string WsCode { get; set; }

        public long AYDate { get; set; }

        /// <summary>
        /// The transaction's packed date: the pump log's start, or its date.
        /// </summary>
        public long TranDate { get; set; }

        public string BritetorId { get; set; }

        /// <summary>
        /// The sale document type of the payment (411, 701, ...).
        /// </summary>
        public string TrType { get; set; }

        /// <summary>
        /// The discount taken on the payment, in total (with VAT) and per litre.
        /// </summary>
        public decimal DiscountAmt { get; set; }

        public decimal DiscountValue { get; set; }

        /// <summary>
        /// The line's amount: an order's goods line keeps its own amount (dispamt); a pump payment
        /// counts what was settled on it (CalAmt, or the paid amount when nothing was settled).
        /// </summary>
        public decimal CalculateDispamt(TransactionType transactionType)
        {
            return transactionType == TransactionType.GoodsTransaction ? dispamt : CalAmt;
        }

        /// <summary>
        /// Sets the data of the line's sale document: its amount, the payment method (the payment
        /// type T) and, when the discount is taken (discountstatus "Y"), the discount. Returns the line.
        /// </summary>
        public PrZaltalio UpdateBaseData(TransactionType transactionType)
        {
            dispamt = CalculateDispamt(transactionType);
            if (long.TryParse(tranType, out var payMethod))
            {
                PayMethod = payMethod;
            }

            Discount = discountstatus == "Y" && DiscountAmt > 0
                ? new VALLENEX.Model.Discount { DiscountValue = DiscountValue, DISP_AMT = DiscountAmt }
                : null;
            return this;
        }
    }
}

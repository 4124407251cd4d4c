/*
 * Carries the TxnId and builds its message from it, so callers pass only the id.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class PaymentHasBeenSucceedException : Exception
    {
        public string TxnId { get; }

        public PaymentHasBeenSucceedException(string txnId) : base($"Giao dịch {txnId} đã được thanh toán")
        {
            TxnId = txnId;
        }
    }
}

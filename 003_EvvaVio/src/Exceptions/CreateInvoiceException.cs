/*
 * An exception that carries a ZaltalioTransactionInfo next to its message, so whoever catches it
 * can read that transaction.
 */
using System;
using EvvaVio.Model.Transaction;

namespace EvvaVio.Exceptions
{
    public class CreateInvoiceException : Exception
    {
        public ZaltalioTransactionInfo ZaltalioTransactionInfo { get; }

        public CreateInvoiceException(ZaltalioTransactionInfo zaltalioTransactionInfo, string message) : base(message)
        {
            ZaltalioTransactionInfo = zaltalioTransactionInfo;
        }
    }
}

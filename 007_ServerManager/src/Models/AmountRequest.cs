/*
 * Carries one forecourt command request as plain settable properties with no logic, so a
 * deserializer fills it field by field. Amounts, points and the pay type are decimals, and the
 * transaction id is a BigInteger. Every other field, dates and codes included, stays text that
 * callers must parse themselves.
 */
using System.Numerics;

namespace ServerManager.Models
{
    /// <summary>
    /// A forecourt command's request (requestData of the command line), read by its lowercase wire names.
    /// </summary>
    public class AmountRequest
    {
        public string apiname { get; set; }
        public string requestid { get; set; }
        public string requestdate { get; set; }
        /// <summary>
        /// BigInteger holds a transaction id wider than 64 bits without overflow.
        /// </summary>
        public BigInteger txnid { get; set; }
        public string pumptrantype { get; set; }
        public string trantype { get; set; }
        public decimal amount { get; set; }
        public decimal remainingamount { get; set; }
        public decimal point { get; set; }
        public decimal paytype { get; set; }
        public string plxid { get; set; }
        public string productcode { get; set; }
        public string cardno { get; set; }
        public string cardnumber { get; set; }
        public string refnumber { get; set; }
        public string posid { get; set; }
        public string storecode { get; set; }
        public string approvalcode { get; set; }
        public string statuscode { get; set; }
        public string bankcode { get; set; }
        public string entrymode { get; set; }
        public string posworkperiod { get; set; }
        public string invoicenumber { get; set; }
        public string manualstatus { get; set; }
        public string note { get; set; }
    }
}

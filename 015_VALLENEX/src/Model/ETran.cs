using System;

namespace VALLENEX.Model
{
    /// <summary>One earlier invoice of a vehicle, as the invoice control (KSHĐ) reads it.</summary>
    public class ETran
    {
        public string BranchCode { get; set; }
        public long Sequence { get; set; }
        public DateTime TransactionDate { get; set; }
        public string CustomerCode { get; set; }
        public string CustomerName { get; set; }
        public string TaxCode { get; set; }
    }
}

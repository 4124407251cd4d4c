namespace VALLENEX.Model
{
    /// <summary>The discount of one sale line (EGASTT.GetDiscountInfo); JSON-serialised with PrZaltalio.</summary>
    public class Discount
    {
        public decimal DiscountValue { get; set; }
        public decimal AMT { get; set; }
        public decimal DISP_AMT { get; set; }
        public string DiscountEventName { get; set; }
        public string DiscountRemarks { get; set; }
        public string PrName { get; set; }
    }
}

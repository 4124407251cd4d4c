namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// The discount of one payment type: per litre (DiscountValue) and in total (DiscountAmt);
    /// HasPayment "YES" when the customer takes it.
    /// </summary>
    public class DiscountInfo
    {
        public double DiscountValue { get; set; }

        public double DiscountAmt { get; set; }

        public string HasPayment { get; set; }
    }
}

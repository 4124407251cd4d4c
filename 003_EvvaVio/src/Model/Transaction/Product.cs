namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// A non-fuel product with its price, and the count ordered.
    /// </summary>
    public class Product
    {
        public long ProductId { get; set; }

        public string ProductCode { get; set; }

        public string ProductName { get; set; }

        public decimal ConvFactor { get; set; }

        public decimal Price { get; set; }

        public int Count { get; set; }
    }
}

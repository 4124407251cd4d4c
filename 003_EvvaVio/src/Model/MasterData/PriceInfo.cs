namespace EvvaVio.Model.MasterData
{
    /// <summary>
    /// A product's price: price row id, price with VAT, price before VAT, VAT rate (a fraction) and
    /// environmental tax.
    /// </summary>
    public class PriceInfo
    {
        public long PriceId { get; set; }

        public long ProductId { get; set; }

        public double Price { get; set; }

        public double PricePreVat { get; set; }

        public double PreVat { get; set; }

        public double EnvironmentalTax { get; set; }
    }
}

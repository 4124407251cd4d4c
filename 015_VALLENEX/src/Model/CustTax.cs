/*
 * Holds an e-invoice buyer's identifiers, tax and QHNS codes and contact details as plain settable
 * properties.
 */
namespace VALLENEX.Model
{
    /// <summary>The buyer of an e-invoice.</summary>
    public class CustTax
    {
        public string BritetorId { get; set; }
        public string TaxCode { get; set; }
        public string QHNSCode { get; set; }
        public string Name { get; set; }
        public string Address { get; set; }
        public string Email { get; set; }
    }
}

/*
 * Customer kinds a BritetorInfo carries; None is the zero default.
 */
namespace EvvaVio.Enums
{
    public enum CustomerType
    {
        None,
        NationDebt,
        StationDebt,
        ArchivedProduct,
        Enterprise,
        Ecommerce
    }
}

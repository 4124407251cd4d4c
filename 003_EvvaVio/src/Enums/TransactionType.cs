/*
 * Transaction kinds: fuel, fuel order, goods or quota, fuel first.
 */
namespace EvvaVio.Enums
{
    public enum TransactionType
    {
        FuelTransaction,
        FuelOrderTransaction,
        GoodsTransaction,
        QuotaTransaction
    }
}

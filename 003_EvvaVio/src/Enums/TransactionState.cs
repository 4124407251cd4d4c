/*
 * Transaction state values; None is the zero default, then Stop.
 */
namespace EvvaVio.Enums
{
    public enum TransactionState
    {
        None,
        Stop
    }
}

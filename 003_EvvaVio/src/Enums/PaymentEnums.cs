/*
 * Payment progress states with explicit values 0 to 2, Pending first.
 */
namespace EvvaVio.Enums
{
    public enum PaymentEnums
    {
        Pending = 0,
        PaymentPending = 1,
        PaymentSuccess = 2
    }
}

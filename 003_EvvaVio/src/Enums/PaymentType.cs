/*
 * Payment kinds numbered 3 and 4; the default 0 matches neither.
 */
namespace EvvaVio.Enums
{
    public enum PaymentType
    {
        QrCode = 3,
        OrderCode = 4
    }
}

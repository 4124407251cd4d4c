/*
 * Values held in PumpConfig.PumpStatus; Active is the zero default.
 */
namespace EvvaVio.Enums
{
    public enum PumpStatus
    {
        Active,
        Licensed,
        QuotaExecuting
    }
}

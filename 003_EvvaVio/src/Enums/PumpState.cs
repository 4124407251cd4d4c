/*
 * Pump access state values; None is the zero default, then HasAccess.
 */
namespace EvvaVio.Enums
{
    public enum PumpState
    {
        None,
        HasAccess
    }
}

/*
 * Commands a PumpMediator executes; WebSocketManager sends UpdateState on pump reload and
 * CallBackPresetPayOff once a preset's log appears.
 */
namespace EvvaVio.Enums
{
    public enum PumpAction
    {
        GetPumpLogs,
        StartReceiveLog,
        StopReceiveLog,
        AccessData,
        SaveQuotaTransaction,
        SaveIdentityTransaction,
        StartQuota,
        StopQuota,
        Preset,
        PresetPumpLog,
        CallBackPresetPayOff,
        RefundFuelOrder,
        UpdateState,
        UpdateException
    }
}

/*
 * Actions WebSocketManager.Execute handles; UpdateParameter, SendPumpStateToClient,
 * UpdateDataWithKey and RemoveData return default after their side effect.
 */
namespace EvvaVio.Enums
{
    public enum ServerAction
    {
        UpdateParameter,
        GetPumps,
        GetPumpWithPumpId,
        GetPumpLogByPumpId,
        GetWorkShift,
        GetState,
        SendCommandToPump,
        SendToAgas,
        SendPumpStateToClient,
        AccessData,
        UpdateDataWithKey,
        RemoveData
    }
}

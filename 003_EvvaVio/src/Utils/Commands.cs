namespace EvvaVio.Utils
{
    /// <summary>
    /// Names of the commands the server pushes to its clients.
    /// </summary>
    public static class Commands
    {
        public const string SendPumpLogCommand = "SendPumpLogCommand";
        public const string PumpLogPresetReturn = "PumpLogPresetReturn";
        public const string RefundFuelOrder = "RefundFuelOrder";
        public const string RefundFuelOrderResult = "RefundFuelOrderResult";
        public const string QuotaNotification = "QuotaNotification";
    }
}

namespace ServerManager.Models
{
    /// <summary>
    /// A pump log of the AGAS database: what the pump was asked for (Cmd*) and gave (Ret*), its times (packed dates) and shift.
    /// </summary>
    public class UnitLog
    {
        public long ProductId { get; set; }
        public long PumpId { get; set; }
        public decimal SalePrice { get; set; }
        public double CmdAmt { get; set; }
        public double CmdQty { get; set; }
        public long CmdTime { get; set; }
        public double RetAmt { get; set; }
        public decimal RetQty { get; set; }
        public long RetTime { get; set; }
        public long StartTime { get; set; }
        public string WShiftCode { get; set; }
    }
}

namespace EvvaVio.Model.MasterData
{
    /// <summary>
    /// A work shift of the station: its id, the cashier's user, the shift's staff, code and number.
    /// </summary>
    public class WorkShiftInfo
    {
        public string WorkShiftId { get; set; }

        public string UserId { get; set; }

        public string WorkMan { get; set; }

        public string WorkShiftCode { get; set; }

        public int WorkShiftNo { get; set; }
    }
}

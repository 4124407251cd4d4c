using VALLENEX.Model;

namespace VALLENEX
{
    /// <summary>
    /// The windows of the invoice control (EGASTT.CheckInvoiceControl): packed times around the
    /// sale (start..end is before it, end..over after it) and the block lengths in hours.
    /// </summary>
    public class VehicleCheckContext
    {
        public int vehicleBlockTime, vehiclegPGrpBlockTime;
        public long veihicleCheckStartTime, veihicleCheckEndTime, veihicleCheckOverTime, veihiclePGrpCheckStartTime, veihiclePGrpCheckOverTime;

        public bool IsInCheckWindow(ETran t) => t.Sequence >= veihicleCheckStartTime && t.Sequence <= veihicleCheckEndTime;
        public bool IsInOverWindow(ETran t) => t.Sequence >= veihicleCheckEndTime && t.Sequence <= veihicleCheckOverTime;
        public bool IsInPGroupCheckWindow(ETran t) => t.Sequence >= veihiclePGrpCheckStartTime && t.Sequence <= veihicleCheckEndTime;
        public bool IsInPGroupOverWindow(ETran t) => t.Sequence >= veihicleCheckEndTime && t.Sequence <= veihiclePGrpCheckOverTime;

        /// <summary>A pair { left, right } of invoice times that straddles the sale within the block time.</summary>
        public bool IsWithinBlockTime(object pair) => Straddles(pair, vehicleBlockTime);
        public bool IsWithinPGroupBlockTime(object pair) => Straddles(pair, vehiclegPGrpBlockTime);

        private bool Straddles(object pair, int hours)
        {
            dynamic p = pair;
            long left = p.left, right = p.right;
            return veihicleCheckEndTime >= left && veihicleCheckEndTime <= right && left != right && right - left <= hours * 3600L;
        }
    }
}

namespace EvvaVio.Model.Communicate
{
    /// <summary>
    /// One pump in the pump controller's "requeststatus" reply; status 2 means the pump is busy.
    /// </summary>
    public class AgasPumpConfig
    {
        public long pumpid { get; set; }

        public double saleprice { get; set; }

        public int status { get; set; }

        public string message { get; set; }
    }
}

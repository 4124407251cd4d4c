namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// Sent when a work shift opens; the shift is passed on to the other clients as it came.
    /// </summary>
    public class OpenNewWorkShiftRequest
    {
        public object WorkShift { get; set; }
    }
}

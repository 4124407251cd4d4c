namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// Moves the client from one pump to another; OldPump 0 means the client's current pump.
    /// </summary>
    public class ChangePumpRequest
    {
        public long OldPump { get; set; }

        public long NewPump { get; set; }
    }
}

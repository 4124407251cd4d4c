namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// Takes a pump log for a payment of type TranType (0: no payment).
    /// </summary>
    public class AssignHandleRequest
    {
        public string TxnId { get; set; }

        public int TranType { get; set; }
    }
}

namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// A customer's contract at the station: order (contract) id, credit id and AR clearing mode.
    /// </summary>
    public class CustToPos
    {
        public long OrderI { get; set; }

        public long CreditI { get; set; }

        public int AR_ClearMode { get; set; }
    }
}

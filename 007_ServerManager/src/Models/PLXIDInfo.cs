namespace ServerManager.Models
{
    /// <summary>
    /// A loyalty (PLXID) customer as the loyalty service knows it.
    /// </summary>
    public class PLXIDInfo
    {
        public string plxid { get; set; }
        public string plxidtype { get; set; }
        public string taxnumber { get; set; }
        public string balanceStatus { get; set; }
        public string emailAddress { get; set; }
        public string phone { get; set; }
        public string customerName { get; set; }
    }
}

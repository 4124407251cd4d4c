namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// ESC's credit check: status "0" is success; CLimit and CUsed are the limit and the amount used.
    /// </summary>
    public class EscResponse
    {
        public string ResponseStatus { get; set; }

        public string StatusDescription { get; set; }

        public long CUsed { get; set; }

        public long CLimit { get; set; }
    }
}

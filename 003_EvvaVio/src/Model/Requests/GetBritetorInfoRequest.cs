namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// A customer lookup by an id of type TypeSearching ("9" ids are padded to 9 digits).
    /// </summary>
    public class GetBritetorInfoRequest
    {
        public string TypeSearching { get; set; }

        public string ValueSearching { get; set; }

        public long PumpId { get; set; }

        public bool IsQuotaRequest { get; set; }

        public bool IsRequireDebt { get; set; }

        public string License { get; set; }
    }
}

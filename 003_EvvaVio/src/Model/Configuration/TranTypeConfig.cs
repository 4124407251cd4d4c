namespace EvvaVio.Model.Configuration
{
    /// <summary>
    /// The integration entry of a transaction type: type id, entry code, integration mode,
    /// direction and source class.
    /// </summary>
    public class TranTypeConfig
    {
        public long TT { get; set; }

        public string E { get; set; }

        public int ET { get; set; }

        public int Dir { get; set; }

        public string SrcClass { get; set; }
    }
}

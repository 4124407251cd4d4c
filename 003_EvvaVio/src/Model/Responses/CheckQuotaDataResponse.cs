namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// One quota line of Portal's quota check.
    /// </summary>
    public class CheckQuotaDataResponse
    {
        public string QuotaId { get; set; }

        public string ProductName { get; set; }
    }
}

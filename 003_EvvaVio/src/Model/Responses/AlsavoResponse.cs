namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// The common reply of the station's central services (configuration, token check, tax, order,
    /// Portal): a code, a message and the data; Portal quota checks add the customers of the quota.
    /// </summary>
    public class AlsavoResponse
    {
        public string Code { get; set; }

        public string Message { get; set; }

        public object Data { get; set; }

        public CustQuota Qhm { get; set; }
    }
}

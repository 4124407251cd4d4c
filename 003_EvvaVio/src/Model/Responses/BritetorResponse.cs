namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// The loyalty service's reply; StatusCode "1" is success.
    /// </summary>
    public class BritetorResponse
    {
        public string StatusCode { get; set; }

        public object Data { get; set; }
    }
}

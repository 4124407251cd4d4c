namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// One item of the loyalty service's reply data.
    /// </summary>
    public class GetDataBritetorResponse
    {
        public string Reason { get; set; }
    }
}

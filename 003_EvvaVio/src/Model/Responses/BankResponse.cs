namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// A bank or payment hub reply; Data is the JSON payload.
    /// </summary>
    public class BankResponse
    {
        public string Message { get; set; }

        public object Data { get; set; }
    }
}

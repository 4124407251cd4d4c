namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// A named extra value of a bank payment message.
    /// </summary>
    public class AdditionalData
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}

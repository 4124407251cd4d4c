namespace EvvaVio.Exceptions
{
    /// <summary>
    /// A warning reported to the client with its own code and data.
    /// </summary>
    public class StationWarningException : StationException
    {
        public string Code { get; }

        public new object Data { get; }

        public StationWarningException(string code, string message, object data = null) : base(message)
        {
            Code = code;
            Data = data;
        }
    }
}

using System;
using EvvaVio.Utils;

namespace EvvaVio.Exceptions
{
    /// <summary>
    /// A failure reported to the client with the code of its Response (SystemError when none is given).
    /// </summary>
    public class StationException : Exception
    {
        public Response Response { get; }

        public StationException(Response response, string message = null) : base(message ?? response?.Message)
        {
            Response = response ?? Response.SystemError;
        }

        public StationException(string message) : this(Response.SystemError, message)
        {
        }
    }
}

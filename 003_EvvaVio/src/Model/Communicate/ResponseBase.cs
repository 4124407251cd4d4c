using EvvaVio.Exceptions;

namespace EvvaVio.Model.Communicate
{
    /// <summary>
    /// One WebSocket message, both ways: the command, the Code and Message of a Utils.Response, and
    /// the command's data.
    /// </summary>
    public class ResponseBase
    {
        public string Command { get; set; }

        public string Code { get; set; }

        public string Message { get; set; }

        public object Data { get; set; }

        public static ResponseBase Ok(string command, object data = null)
        {
            return new ResponseBase
            {
                Command = command,
                Code = Utils.Response.Success.Code,
                Message = Utils.Response.Success.Message,
                Data = data
            };
        }

        public static ResponseBase Fail(string command, Utils.Response response)
        {
            return new ResponseBase
            {
                Command = command,
                Code = response.Code,
                Message = response.Message
            };
        }

        /// <summary>
        /// A failure without a Response of its own is reported as SystemError with the given text.
        /// </summary>
        public static ResponseBase Fail(string command, string message)
        {
            return new ResponseBase
            {
                Command = command,
                Code = Utils.Response.SystemError.Code,
                Message = message
            };
        }

        /// <summary>
        /// The exception's Response gives the code and its message the text, which may be more
        /// specific than the Response's own message.
        /// </summary>
        public static ResponseBase FromException(string command, StationException exception)
        {
            return new ResponseBase
            {
                Command = command,
                Code = exception.Response.Code,
                Message = exception.Message
            };
        }

        public static ResponseBase FromWarning(string command, StationWarningException exception)
        {
            return new ResponseBase
            {
                Command = command,
                Code = exception.Code,
                Message = exception.Message,
                Data = exception.Data
            };
        }
    }
}

using System;
using System.Net;
using EvvaVio.Exceptions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// The answer of an HTTP call: status, body and reason phrase.
    /// </summary>
    public class HttpResponseData
    {
        public HttpStatusCode StatusCode { get; set; }

        public bool IsSuccess { get; set; }

        public string Content { get; set; }

        /// <summary>
        /// The reason phrase of the status.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// The body read as JSON, whatever the status; default for an empty body.
        /// </summary>
        public T GetContent<T>()
        {
            return string.IsNullOrEmpty(Content) ? default : JsonConvert.DeserializeObject<T>(Content);
        }

        /// <summary>
        /// The body read as JSON when the status is a success. Otherwise it throws: a StationException
        /// with the Response that errorResolver gives for the body's "code", or, without a resolver or
        /// a code, an HttpCallException with the body's "message" (or the status).
        /// </summary>
        public T GetSuccessContent<T>(Func<string, Utils.Response> errorResolver = null)
        {
            if (IsSuccess)
            {
                return GetContent<T>();
            }

            JObject body = null;
            try
            {
                body = string.IsNullOrEmpty(Content) ? null : JObject.Parse(Content);
            }
            catch (JsonReaderException)
            {
                // A body that is not a JSON object carries no code.
            }

            var code = body?.GetValue("code", StringComparison.OrdinalIgnoreCase)?.ToString();
            if (errorResolver != null && !string.IsNullOrEmpty(code))
            {
                throw new StationException(errorResolver(code));
            }

            var message = body?.GetValue("message", StringComparison.OrdinalIgnoreCase)?.ToString();
            throw new HttpCallException(!string.IsNullOrEmpty(message) ? message : $"{(int)StatusCode} {Message}");
        }

        public override string ToString()
        {
            return $"StatusCode: {(int)StatusCode} {Message}, Content: {Content}";
        }
    }
}

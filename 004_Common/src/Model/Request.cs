/*
 * Command envelopes that pair a commandCode with an untyped object payload; Request adds a client
 * id and Response adds a responseCode.
 */
namespace Common.Model
{
    public class Request
    {
        public string commandCode { get; set; }
        public int clienId { get; set; }
        public object requestData { get; set; }
        public Request() { }
    }

    public class Response
    {
        public string commandCode { get; set; }
        public string responseCode { get; set; }
        public object responseData { get; set; }

        public Response() { }
    }

}

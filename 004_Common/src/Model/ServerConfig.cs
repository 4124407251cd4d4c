/*
 * Connection settings for one server: host, port, service, access token and custom port as
 * strings, plus a createTransactionYourSelf flag.
 */
using System;

namespace Common.Model
{
    public class ServerConfig
    {
        public string host { get; set; }
        public string port { get; set; }
        public string service { get; set; }
        public string accessToken { get; set; }
        public string customPort { get; set; }
        public Boolean createTransactionYourSelf { get; set; }


        public ServerConfig() { }

    }
}

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Common.Model;
using Common.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServerManager.Controller;
using ServerManager.Models;

namespace ServerManager
{
    /// <summary>
    /// The station service's state that every command reads (its logger, the station configuration
    /// downloaded at the start, the loyalty and start-time data of transactions in progress) and its command
    /// listener: one Common.Model.Request JSON a line on a TCP connection, answered by one Response line.
    /// </summary>
    public class SocketManager
    {
        public static ThreadWriteToFile threadWriteToFile;
        public static DbConfig dbConfig;
        public static KTMConfig ktmConfig;
        public static ServerConfig serverConfig;
        public static string StationCode;
        public static ConcurrentDictionary<string, PLXIDInfo> CCD_PLXID_INFO = new ConcurrentDictionary<string, PLXIDInfo>();
        public static ConcurrentDictionary<string, DateTime> CCD_TXNID_STARTTIME = new ConcurrentDictionary<string, DateTime>();

        private static readonly Dictionary<string, Func<JObject, JObject>> Commands = new Dictionary<string, Func<JObject, JObject>>
        {
            ["zaltalio_pumpcompleterequest"] = request => CMDPumpCompleteRequest.responsePumpCompleteRequest(request),
            ["zaltalio_confirmproductrequest"] = CMDConfirmProductRequest.responseConfirmProductRequest
        };

        public static int Listen(int port)
        {
            var listener = new TcpListener(IPAddress.Any, port);
            listener.Start();
            Task.Run(async () =>
            {
                while (true)
                {
                    var client = await listener.AcceptTcpClientAsync();
                    _ = Task.Run(() => Serve(client));
                }
            });
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        private static void Serve(TcpClient client)
        {
            using (client)
            using (var reader = new StreamReader(client.GetStream(), new UTF8Encoding(false)))
            using (var writer = new StreamWriter(client.GetStream(), new UTF8Encoding(false)) { AutoFlush = true })
            {
                try
                {
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        writer.WriteLine(JsonConvert.SerializeObject(Answer(line)));
                    }
                }
                catch (IOException)
                {
                    // the client went away
                }
            }
        }

        /// <summary>
        /// "00" with the controller's reply; "31" for a line that is no request or names no command the
        /// service holds; "02" when the controller fails.
        /// </summary>
        private static Response Answer(string line)
        {
            Request request;
            try
            {
                request = JsonConvert.DeserializeObject<Request>(line);
            }
            catch (JsonException)
            {
                request = null;
            }

            var response = new Response { commandCode = request?.commandCode, responseCode = "31" };
            if (request?.commandCode == null || !Commands.TryGetValue(request.commandCode, out var command) || !(request.requestData is JObject data))
            {
                return response;
            }

            try
            {
                response.responseData = command(data);
                response.responseCode = "00";
            }
            catch (Exception ex)
            {
                threadWriteToFile.Enqueue(new ErrorLog(request.commandCode, ex.ToString()));
                response.responseCode = "02";
            }

            return response;
        }
    }
}

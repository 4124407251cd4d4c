/*
 * Serves WebSocket clients over raw TCP. Serve reads the HTTP upgrade header, requires a
 * Sec-WebSocket-Key and a token, answers 101 itself and wraps the stream with
 * WebSocketProtocol.CreateFromStream. After IdentificationService registers the client, Receive
 * and SendQueue run side by side on the same socket until it leaves the Open state. Once past the
 * handshake, the connection is removed from ConnectionManager however it ends.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Model.Communicate;
using EvvaVio.Observer.UnitLogSubject;
using EvvaVio.Services;
using EvvaVio.Utils;
using EvvaVio.WebSocketHandler;
using Newtonsoft.Json;

namespace ServerManager
{
    /// <summary>
    /// The payment service's WebSocket server for POS and Zaltalio clients. Mono's HttpListener has no
    /// WebSockets, so it answers the upgrade on a TcpListener itself. A client connects to
    /// ws://host:PORT/?token=DEVICE&amp;clientType=0|1&amp;pump=PUMPID, is registered by
    /// IdentificationService.ValidateConnected and gets InitConnection; each text frame is a ResponseBase
    /// command for FunctionHandler.Invoke, whose answer, like every message queued for the client, goes back
    /// as a text frame.
    /// </summary>
    public class WebSocketServer
    {
        /// <summary>
        /// Fixed value that the WebSocket handshake appends to the client's key before hashing; the
        /// client rejects any other result.
        /// </summary>
        private const string Rfc6455Guid = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11";
        private TcpListener _listener;

        /// <summary>
        /// Port 0 lets the system choose, so the bound port is read back and returned. The accept
        /// loop never awaits a client's task, so one slow client does not delay the next accept.
        /// </summary>
        public int Start(int port)
        {
            _listener = new TcpListener(IPAddress.Any, port);
            _listener.Start();
            Task.Run(async () =>
            {
                while (true)
                {
                    var client = await _listener.AcceptTcpClientAsync();
                    _ = Task.Run(() => Serve(client));
                }
            });
            return ((IPEndPoint)_listener.LocalEndpoint).Port;
        }

        private async Task Serve(TcpClient tcpClient)
        {
            using (tcpClient)
            {
                var stream = tcpClient.GetStream();
                var header = ReadHeader(stream);
                // request[0] is the request line, e.g. "GET /?token=T1&clientType=1 HTTP/1.1", so
                // target[1] is the path with its query. An empty header leaves no target[1] and
                // ends in the 401.
                var request = header.Split(new[] { "\r\n" }, StringSplitOptions.None);
                var target = request[0].Split(' ');
                var key = Header(request, "Sec-WebSocket-Key");
                var query = HttpUtility.ParseQueryString(target.Length > 1 && target[1].Contains("?") ? target[1].Substring(target[1].IndexOf('?')) : "");
                if (key == null || string.IsNullOrEmpty(query["token"]))
                {
                    var refused = Encoding.ASCII.GetBytes("HTTP/1.1 401 Unauthorized\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                    stream.Write(refused, 0, refused.Length);
                    return;
                }

                string accept;
                using (var sha1 = SHA1.Create())
                {
                    // The accept value is Base64(SHA-1(key + GUID)), which the client recomputes
                    // to confirm the upgrade.
                    accept = Convert.ToBase64String(sha1.ComputeHash(Encoding.ASCII.GetBytes(key + Rfc6455Guid)));
                }

                var upgrade = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
                stream.Write(upgrade, 0, upgrade.Length);
                // true marks the server side; the 30 seconds is the keep-alive interval.
                var webSocket = WebSocketProtocol.CreateFromStream(stream, true, null, TimeSpan.FromSeconds(30));
                var connections = ConnectionManager<WebSocket>.GetInstant();
                var connectionId = Guid.Empty;
                try
                {
                    // A missing or unparsable pump gives 0, and a missing clientType gives 0. A
                    // non-numeric clientType throws and ends the connection through the catch.
                    long.TryParse(query["pump"], out var pump);
                    var init = await Container.Resolve<IdentificationService>().ValidateConnected(webSocket, query["token"],
                        (ClientType)int.Parse(query["clientType"] ?? "0"), pump);
                    connectionId = init.Item1;
                    await Send(webSocket, init.Item2);
                    // Started without await so sending and receiving overlap. After Receive
                    // returns, the socket is no longer Open and SendQueue stops at its next check.
                    var sending = SendQueue(webSocket, connections.GetConnection(connectionId));
                    await Receive(webSocket, connectionId);
                    await sending;
                }
                catch (Exception)
                {
                    // the connection ended
                }
                finally
                {
                    // Also runs when ValidateConnected failed, with connectionId still Guid.Empty.
                    connections.RemoveConnection(connectionId);
                }
            }
        }

        private static async Task Receive(WebSocket webSocket, Guid connectionId)
        {
            var buffer = new byte[4096];
            var message = new MemoryStream();
            while (webSocket.State == WebSocketState.Open)
            {
                var result = await webSocket.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None);
                if (result.MessageType == WebSocketMessageType.Close)
                {
                    await webSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None);
                    return;
                }

                // Frames gather here until EndOfMessage: a 10000-byte message read through the
                // 4096-byte buffer arrives as 4096, 4096 and 1808 bytes.
                message.Write(buffer, 0, result.Count);
                if (!result.EndOfMessage) continue;
                var text = Encoding.UTF8.GetString(message.ToArray());
                message.SetLength(0);
                ResponseBase request;
                try
                {
                    request = JsonConvert.DeserializeObject<ResponseBase>(text);
                }
                catch (JsonException)
                {
                    request = null;
                }

                // Text that is not JSON or has no Command gets a CommandInvalid failure without
                // reaching FunctionHandler. The answer is handed to ConnectionManager, not written
                // to the socket here.
                var response = request?.Command == null
                    ? ResponseBase.Fail(request?.Command, Response.CommandInvalid)
                    : await FunctionHandler.GetInstant().Invoke(connectionId, request);
                ConnectionManager<WebSocket>.GetInstant().SendMessage(connectionId, response, false);
            }
        }

        /// <summary>
        /// Sends what is queued for the client; a pump's subject goes as its pump logs.
        /// </summary>
        private static async Task SendQueue(WebSocket webSocket, ClientManager<WebSocket> client)
        {
            while (webSocket.State == WebSocketState.Open)
            {
                // Drains everything queued before sleeping, so a burst goes out back to back and a
                // new item waits up to about 100 ms.
                while (client.Queue.TryDequeue(out var item))
                {
                    await Send(webSocket, item is PumpLogsSubject subject ? ResponseBase.Ok(Commands.SendPumpLogCommand, subject.GetLogs()) : item);
                }

                await Task.Delay(100);
            }
        }

        private static Task Send(WebSocket webSocket, object message)
        {
            var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(message));
            return webSocket.SendAsync(new ArraySegment<byte>(bytes), WebSocketMessageType.Text, true, CancellationToken.None);
        }

        private static string ReadHeader(Stream stream)
        {
            var header = new StringBuilder();
            // Reads one byte at a time so nothing past the blank line, which may already be frame
            // data, is taken from the stream. Each byte becomes one char, and at end of stream
            // whatever was read is returned.
            while (!header.ToString().EndsWith("\r\n\r\n"))
            {
                var b = stream.ReadByte();
                if (b < 0) break;
                header.Append((char)b);
            }

            return header.ToString();
        }

        private static string Header(string[] lines, string name)
        {
            foreach (var line in lines)
            {
                // Name match is case-insensitive; the first matching line wins and its value is
                // trimmed.
                if (line.StartsWith(name + ":", StringComparison.OrdinalIgnoreCase)) return line.Substring(name.Length + 1).Trim();
            }

            return null;
        }
    }
}

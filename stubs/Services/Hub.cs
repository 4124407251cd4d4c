// Stand-in for the central payment hub's WebSocket endpoint that 003 EvvaVio.Utils.WebSocketClient
// connects to (CENTER_URL = "{Socket_host}/ws?terminalId={TERMINAL_ID}"). Mono's HttpListener has no
// WebSocket support, so it is its own TCP listener on 127.0.0.1: it answers the HTTP upgrade of
// GET /ws?terminalId=… (Sec-WebSocket-Accept per RFC 6455; anything else 400), then speaks WebSocket
// through System.Net.WebSockets.WebSocketProtocol. Every text message (a ResponseBase JSON) is kept
// under its terminalId in Received; it sends nothing. A close from the client is answered and ends
// the connection; a text that is not a JSON object closes it as invalid data.
// Start: Hub.Start(port = 0) returns the port; ServicesStandIn.exe starts it on its fourth argument.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class Hub
    {
        /// <summary>Messages received, by terminalId, in order.</summary>
        public static readonly ConcurrentDictionary<string, List<JObject>> Received = new ConcurrentDictionary<string, List<JObject>>();
        private static TcpListener listener;
        private static int port;

        /// <summary>Starts the hub once on the given port (0: a free one) and returns its port.</summary>
        public static int Start(int requested = 0)
        {
            lock (Received)
            {
                if (listener != null) return port;
                listener = new TcpListener(IPAddress.Loopback, requested);
                listener.Start();
                port = ((IPEndPoint)listener.LocalEndpoint).Port;
                new Thread(() =>
                {
                    while (true)
                    {
                        TcpClient client;
                        try { client = listener.AcceptTcpClient(); }
                        catch (Exception) { return; }
                        Task.Run(() => Serve(client));
                    }
                }) { IsBackground = true }.Start();
                return port;
            }
        }

        private static async Task Serve(TcpClient client)
        {
            try
            {
                using (client)
                using (NetworkStream stream = client.GetStream())
                {
                    string head = ReadHead(stream);
                    Match line = Regex.Match(head, @"^GET /ws\?(\S*) HTTP/1\.1\r\n");
                    Match key = Regex.Match(head, @"\r\nSec-WebSocket-Key:\s*(\S+)", RegexOptions.IgnoreCase);
                    string terminal = line.Success ? HttpUtility.ParseQueryString(line.Groups[1].Value)["terminalId"] : null;
                    if (string.IsNullOrEmpty(terminal) || !key.Success)
                    {
                        Write(stream, "HTTP/1.1 400 Bad Request\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                        return;
                    }
                    string accept;
                    using (SHA1 sha = SHA1.Create())
                        accept = Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(key.Groups[1].Value + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                    Write(stream, "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
                    List<JObject> received = Received.GetOrAdd(terminal, _ => new List<JObject>());
                    using (WebSocket ws = WebSocketProtocol.CreateFromStream(stream, isServer: true, subProtocol: null, keepAliveInterval: TimeSpan.FromSeconds(30)))
                    {
                        var buffer = new byte[4096];
                        var message = new MemoryStream();
                        while (ws.State == WebSocketState.Open)
                        {
                            WebSocketReceiveResult result = await ws.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None);
                            if (result.MessageType == WebSocketMessageType.Close)
                            {
                                await ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None);
                                break;
                            }
                            message.Write(buffer, 0, result.Count);
                            if (!result.EndOfMessage) continue;
                            if (result.MessageType == WebSocketMessageType.Text)
                            {
                                JObject m;
                                try { m = JObject.Parse(Encoding.UTF8.GetString(message.ToArray())); }
                                catch (JsonException)
                                {
                                    await ws.CloseAsync(WebSocketCloseStatus.InvalidPayloadData, "not a JSON object", CancellationToken.None);
                                    break;
                                }
                                lock (received) received.Add(m);
                            }
                            message.SetLength(0);
                        }
                    }
                }
            }
            catch (Exception) { } // a dropped connection just ends
        }

        /// <summary>The HTTP request head, read a byte at a time so that no WebSocket frame is taken.</summary>
        private static string ReadHead(Stream stream)
        {
            var head = new StringBuilder();
            for (int b; head.Length < 8192 && !(head.Length >= 4 && head.ToString(head.Length - 4, 4) == "\r\n\r\n") && (b = stream.ReadByte()) >= 0;)
                head.Append((char)b);
            return head.ToString();
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}

// Stand-in for the pump controller (Agas/KTM) behind EvvaVio's WebSocketManager.SendToAgas: a TCP server on
// 127.0.0.1 taking one JSON request per line and answering one JSON line {statuscode, data}. It keeps each
// pump's price, status and preset transaction, and takes the request shapes that the callers send:
// - requeststatus, as {"requeststatus": …, "deviceid": [{"PumpNo"}]}, {"funcname": "requeststatus", "pumps": [{"pump"}]}
//   or {"cmdname": "requeststatus", "param": [{"pumpid"}]}: statuscode "00" and, for each known pump asked,
//   {pumpid, saleprice, status, message}; no known pump: "01".
// - settransaction, as {"cmdname", "pumpId", "txnId", …} or {"funcname", "collectorpump", "transaction", …}:
//   presets the pump for the transaction (status 4), or, asked again for the transaction it holds, stops it
//   and frees the pump (status 1); a pump that is pumping (status 2) or holds another transaction: "02".
// Start: mono PumpControllerStandIn.exe PORT (pumps 1 and 2 at 23000); tests use new PumpController().Start().
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace PumpControllerStandIn
{
    public sealed class AgasPump
    {
        public double Price;
        public int Status = Ready;
        public string TxnId;

        public const int Ready = 1, Pumping = 2, Preset = 4;
    }

    public sealed class PumpController
    {
        private TcpListener listener;

        public readonly Dictionary<long, AgasPump> Pumps = new Dictionary<long, AgasPump>();

        public static void Main(string[] args)
        {
            var controller = new PumpController();
            controller.Pumps[1] = new AgasPump { Price = 23000 };
            controller.Pumps[2] = new AgasPump { Price = 23000 };
            Console.WriteLine("pump controller stand-in on 127.0.0.1:" + controller.Start(args.Length > 0 ? int.Parse(args[0]) : 0));
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Listens on 127.0.0.1 (port 0: a free one) and returns the port.</summary>
        public int Start(int port = 0)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = listener.AcceptTcpClient(); } catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ => Serve(client));
                }
            }) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        public void Stop() => listener.Stop();

        private void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            using (var reader = new StreamReader(stream, new UTF8Encoding(false)))
            using (var writer = new StreamWriter(stream, new UTF8Encoding(false)) { AutoFlush = true })
            {
                try
                {
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        JObject reply;
                        try { lock (this) reply = Answer(JObject.Parse(line)); }
                        catch (JsonException) { reply = Reply("99", "Yêu cầu không hợp lệ"); }
                        writer.WriteLine(reply.ToString(Formatting.None));
                    }
                }
                catch (IOException) { }
            }
        }

        private JObject Answer(JObject request)
        {
            string command = (string)(request["cmdname"] ?? request["funcname"]) ?? (request["requeststatus"] != null ? "requeststatus" : null);
            switch (command)
            {
                case "requeststatus":
                    var asked = (request["param"] ?? request["pumps"] ?? request["deviceid"] ?? new JArray())
                        .Select(p => (long?)(p["pumpid"] ?? p["pump"] ?? p["PumpNo"])).Where(id => id != null && Pumps.ContainsKey(id.Value)).ToList();
                    if (asked.Count == 0) return Reply("01", "Không tìm thấy vòi bơm");
                    var data = new JArray(asked.Select(id => new JObject
                    {
                        ["pumpid"] = id, ["saleprice"] = Pumps[id.Value].Price, ["status"] = Pumps[id.Value].Status, ["message"] = Describe(Pumps[id.Value].Status)
                    }));
                    return new JObject { ["statuscode"] = "00", ["data"] = data };
                case "settransaction":
                    long pumpId = (long?)(request["pumpId"] ?? request["collectorpump"]) ?? 0;
                    string txnId = (string)(request["txnId"] ?? request["transaction"]);
                    if (!Pumps.TryGetValue(pumpId, out var pump)) return Reply("01", "Không tìm thấy vòi bơm");
                    if (pump.Status == AgasPump.Preset && pump.TxnId == txnId)
                    {
                        pump.Status = AgasPump.Ready;
                        pump.TxnId = null;
                        return Reply("00", "Đã kết thúc lệnh");
                    }

                    if (pump.Status != AgasPump.Ready) return Reply("02", Describe(pump.Status));
                    pump.Status = AgasPump.Preset;
                    pump.TxnId = txnId;
                    return Reply("00", "Đã đặt lệnh");
            }

            return Reply("99", "Lệnh không hỗ trợ: " + command);
        }

        private static string Describe(int status) =>
            status == AgasPump.Pumping ? "Vòi đang bơm" : status == AgasPump.Preset ? "Vòi đang có lệnh" : "Sẵn sàng";

        private static JObject Reply(string code, string message) => new JObject { ["statuscode"] = code, ["message"] = message, ["data"] = new JArray() };
    }
}

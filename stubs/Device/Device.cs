// Stand-in for the station automation device ("TĐH"/AGAS) that 008 jalrero.sock1 talks to: a TCP
// server on 127.0.0.1 speaking sock1's frames (parts joined by "^^", then the BCC "0", ended by EOT;
// in Unicode mode UTF-16LE text after one SOH byte, answered in the same mode). A connection first
// sends "10^^<key>" and gets "110^^<session>"; then "<session>^^<cmd>^^<msg>" gets the command's ack
// code with its payload, or its error code with one of the device error codes of sock1's
// getErrDescription. It keeps pump and tank state and computes every payload from it.
// Start: mono DeviceStandIn.exe PORT KEY (one tank "1", pumps "1" and "2"); tests use new Device(key).Start().
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace DeviceStandIn
{
    public sealed class Pump
    {
        public string Tank;
        public double Price, Volume, Amount, Totalizer;
    }

    public sealed class Tank
    {
        public string Product;
        public double Vmax, Height, Volume, Water, Temp;
    }

    public sealed class Device
    {
        private const string Sepr = "^^", Eot = "\u0004";
        private const string StatusOk = "10";
        private readonly string key;
        private TcpListener listener;
        private int sessions;
        private TimeSpan clockOffset;

        public readonly Dictionary<string, Pump> Pumps = new Dictionary<string, Pump>();
        public readonly Dictionary<string, Tank> Tanks = new Dictionary<string, Tank>();

        public Device(string key) { this.key = key; }

        public static void Main(string[] args)
        {
            var device = new Device(args.Length > 1 ? args[1] : "KEY");
            device.Tanks["1"] = new Tank { Product = "RON95", Vmax = 25000, Height = 2800, Volume = 12000, Water = 40, Temp = 28 };
            device.Pumps["1"] = new Pump { Tank = "1", Price = 23000 };
            device.Pumps["2"] = new Pump { Tank = "1", Price = 23000 };
            Console.WriteLine("device stand-in on 127.0.0.1:" + device.Start(args.Length > 0 ? int.Parse(args[0]) : 0));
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

        /// <summary>A sale at the forecourt: the pump delivers the litres from its tank.</summary>
        public void Dispense(string pump, double litres)
        {
            lock (this)
            {
                Pump p = Pumps[pump];
                p.Volume = litres;
                p.Amount = Math.Round(litres * p.Price);
                p.Totalizer += litres;
                Tanks[p.Tank].Volume -= litres;
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                stream.ReadTimeout = 30000;
                string session = null;
                try
                {
                    while (true)
                    {
                        string frame = ReadFrame(stream, out bool unicode);
                        if (frame == null) return;
                        string[] parts = frame.Substring(0, frame.Length - 1).Split(new[] { Sepr }, StringSplitOptions.None);
                        string reply;
                        lock (this) reply = session == null ? Authenticate(parts, ref session) : Command(parts, session);
                        byte[] bytes = unicode ? new byte[] { 1 }.Concat(Encoding.Unicode.GetBytes(reply)).ToArray() : Encoding.ASCII.GetBytes(reply);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
                catch (Exception) { }
            }
        }

        /// <summary>Reads one frame up to its EOT; a leading SOH byte marks UTF-16LE text.</summary>
        private static string ReadFrame(NetworkStream stream, out bool unicode)
        {
            var bytes = new List<byte>();
            var buffer = new byte[1024];
            unicode = false;
            while (true)
            {
                int n = stream.Read(buffer, 0, buffer.Length);
                if (n <= 0) return null;
                bytes.AddRange(buffer.Take(n));
                unicode = bytes[0] == 1;
                string text = unicode ? Encoding.Unicode.GetString(bytes.ToArray(), 1, (bytes.Count - 1) & ~1) : Encoding.ASCII.GetString(bytes.ToArray());
                if (text.EndsWith(Eot)) return text;
            }
        }

        private static string Frame(string code, string payload) => code + Sepr + payload + Sepr + "0" + Sepr + Eot;

        private string Authenticate(string[] parts, ref string session)
        {
            if (parts.Length < 3 || parts[0] != "10") return Frame("210", "312");
            if (parts[1] != key) return Frame("210", "310");
            session = "S" + Interlocked.Increment(ref sessions);
            return Frame("110", session);
        }

        /// <summary>Ack and error codes as sock1 reads them: 100/200 + cmd, cmd*10 (+1) for 61-69.</summary>
        private static string Ack(int cmd) => cmd >= 61 && cmd <= 69 ? (cmd * 10).ToString() : (100 + cmd).ToString();
        private static string Err(int cmd) => cmd >= 61 && cmd <= 69 ? (cmd * 10 + 1).ToString() : (200 + cmd).ToString();

        private string Command(string[] parts, string session)
        {
            // "<session>^^<cmd>^^<msg>^^<bcc>^^": the message may hold "^^" itself.
            if (parts.Length < 5 || !int.TryParse(parts[1], out int cmd)) return Frame("312", "312");
            if (parts[0] != session) return Frame(Err(cmd), "311");
            string msg = string.Join(Sepr, parts, 2, parts.Length - 4);
            string[] fields = msg.Split('|');
            Pumps.TryGetValue(fields[0], out Pump pump);
            Tanks.TryGetValue(fields[0], out Tank tank);
            switch (cmd)
            {
                case 17:
                    if (msg != "")
                    {
                        if (!DateTime.TryParseExact(msg, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime set))
                            return Frame(Err(cmd), "443");
                        clockOffset = set - DateTime.Now;
                    }
                    return Frame(Ack(cmd), (DateTime.Now + clockOffset).ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture));
                case 31:
                    if (pump == null) return Frame(Err(cmd), "417");
                    if (fields.Length < 2 || !double.TryParse(fields[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double price) || price <= 0)
                        return Frame(Err(cmd), "443");
                    pump.Price = price;
                    return Frame(Ack(cmd), Join(fields[0], price));
                case 21:
                    return pump == null ? Frame(Err(cmd), "417") : Frame(Ack(cmd), Join(fields[0], StatusOk, pump.Totalizer));
                case 36:
                    return pump == null ? Frame(Err(cmd), "417") : Frame(Ack(cmd), Join(StatusOk, pump.Price, pump.Volume, pump.Amount, pump.Totalizer, 0));
                case 26:
                    if (tank == null) return Frame(Err(cmd), "421");
                    return Frame(Ack(cmd), Join(fields[0], (DateTime.Now + clockOffset).ToString("yyyyMMddHHmmss"), tank.Product, tank.Vmax, tank.Height,
                        tank.Temp, tank.Volume, V15(tank), Level(tank, tank.Volume + tank.Water), Level(tank, tank.Water), StatusOk));
                case 35:
                    if (tank == null) return Frame(Err(cmd), "421");
                    return Frame(Ack(cmd), Join(tank.Temp, tank.Temp, tank.Temp, tank.Temp, tank.Temp, tank.Temp, tank.Volume + tank.Water, tank.Water,
                        V15(tank), Level(tank, tank.Volume + tank.Water), Level(tank, tank.Water), StatusOk, 0, 0, tank.Vmax,
                        tank.Volume < tank.Vmax * 0.1 ? 1 : 0));
                default:
                    return Frame(Err(cmd), "481");
            }
        }

        /// <summary>Height in mm of a volume in an upright cylinder.</summary>
        private static double Level(Tank t, double volume) => Math.Round(volume / t.Vmax * t.Height, 1);

        /// <summary>Volume at 15 °C (thermal expansion 0.00095 per degree).</summary>
        private static double V15(Tank t) => Math.Round(t.Volume * (1 - 0.00095 * (t.Temp - 15)), 1);

        private static string Join(params object[] values) =>
            string.Join("|", values.Select(v => Convert.ToString(v, CultureInfo.InvariantCulture)));
    }
}

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using JALBEZA;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PumpControllerStandIn;
using ServicesStandIn;
using SqlStandIn;
using Xunit;

/// <summary>
/// xUnit creates one Host for every class marked [Collection("server")] and disposes it after the
/// last, so those classes share one process and its data.
/// </summary>
[CollectionDefinition("server")]
public class ServerCollection : ICollectionFixture<Host>
{
}

/// <summary>
/// `mono ServerManager.exe` as a station runs it, from a copy of its folder whose App.config and
/// Config/config.json name free ports on this machine: the services stand-in holds the station's config
/// (EUInfo.aspx) with its databases on the SQL Server stand-in (a data folder of the test's), the central
/// hub's stand-in, and the pump controller's stand-in with pumps 1 and 2.
/// </summary>
public sealed class Host : IDisposable
{
    public static readonly string Data = Path.Combine(Path.GetTempPath(), "servermanager_" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Connection string parts for the station and pump databases: StandInConnection takes them as
    /// they are, while ADO connection strings prefix a provider.
    /// </summary>
    public const string Zaltalio = "Database=station", Agas = "Database=agas";
    /// <summary>
    /// Seeded times are offsets from this value, with 86400 used as one day and 43200 or 7200 to
    /// place prices earlier.
    /// </summary>
    public static readonly long Now = localsetting.SQLgetDate();
    public readonly PumpController Controller = new PumpController();
    public readonly int CommandPort = FreePort(), PaymentPort = FreePort(), HubPort;
    private readonly Process process;
    public readonly StringBuilder Output = new StringBuilder();

    public Host()
    {
        Directory.CreateDirectory(Data);
        Environment.SetEnvironmentVariable("STANDIN_DATA_FOLDER", Data);
        Controller.Pumps[1] = new AgasPump { Price = 23000 };
        Controller.Pumps[2] = new AgasPump { Price = 21000 };
        var services = new Uri(Server.Start());
        Server.Database = "Provider=SQLOLEDB;" + Zaltalio;
        HubPort = Hub.Start();
        var einvoice = services + "einvoice/service.asmx";
        Execute(Zaltalio,
            "Insert into POS (I, C, N, Address, BusinessLocationCode, Grp, K1) values (63, '212063', 'CHXD 63', '1 Đường A', 'BL63', 10, 'K1')",
            "Insert into WShift (I, C, Ca, POS, WDate, WStatus, WMan) values (7, 'CA1', 2, 63, " + (Now - 86400) + ", 0, '9')",
            "Insert into U2Staff (U, S) values (42, '9')",
            "Insert into Staff (I, N) values (9, 'Nguyễn Văn A')",
            "Insert into MD.P (I, C, N, UoM) values (5, '0800001', 'Xăng RON 95', 1)",
            "Insert into v_P (I, C, N, UoM) values (5, '0800001', 'Xăng RON 95', 1)",
            "Insert into MD.UoM (I, N) values (1, 'Lít')",
            "Insert into Tank (I, P) values (1, 5)",
            "Insert into Pump (I, ShortN, Tank, TDHID, UseTDH, PStatus) values (1, 'V1', 1, 1, 1, 1), (2, 'V2', 1, 2, 1, 1)",
            "Insert into TPrice (I, T, D, Fin, srcID, dstID, waterID, I1, I3, I4, I7) values (9, 'PC1', " + (Now - 43200) + ", 1, -1, -1, 5, 18000, 0.1, 2000, 22000)",
            "Insert into BOS.TT (I, C, CreditArea) values (1, '411', 5), (2, 'TT2', 5), (3, '412', 5), (4, '701', 5), (5, '416', 5)",
            "Insert into BOS.TTE (I, C) values (10, '401'), (11, '4011')",
            "Insert into BOS.T2E (T, E, C, Integration, Dir, FinVal) values (1, 10, '1', 3, 1, 1), (1, 11, '2', 1, 1, 1), (2, 10, '1', 3, 1, 1), (2, 11, '2', 1, 1, 1), (3, 10, '1', 3, 1, 1), (3, 11, '2', 1, 1, 1), (4, 10, '1', 3, 1, 1), (4, 11, '2', 1, 1, 1), (5, 10, '1', 3, 1, 1), (5, 11, '2', 1, 1, 1)",
            "Insert into MD.Company (I, C, N, Address) values (212, '212', 'Công ty Xăng dầu', 'Hà Nội')",
            "Insert into EINVInfo (C, N) values ('einv_user', 'seller_" + Guid.NewGuid().ToString("N") + "'), ('einv_upass', '" + BosBase.BUtils.TBTEncrypt("pw") + "'), ('einv_acctn', 'acct'), " +
            "('einv_acctp', '" + BosBase.BUtils.TBTEncrypt("apw") + "'), ('einv_url', '" + einvoice + "'), ('einv_url1', '" + einvoice + "'), ('einv_url2', '" + einvoice + "'), ('einv_taxcode', '0100000001'), ('einv_len', '7')",
            "Insert into MD.EInvLinks (API, URL, EInvVersion) values (3, '" + einvoice + "', 1)",
            "Insert into InvMaster (I, C, N) values (1, 'AA/25E', '1/001')",
            "Insert into EInvSeriGrp (I, Status) values (1, 0)",
            "Insert into EInvSeriMaster (SeriGrp, Seri, EffDate) values (1, 1, 0)",
            "Insert into EInvSeri_Remake (SeriGrp, POS, TT, EffDate) values (1, 63, 1, 0), (1, 63, 4, 0), (1, 63, 5, 0)",
            "Insert into MD.sysparams (C, sysvalue) values ('KTM_PLXID_URL_GET_TOKEN', '" + services + "plxid/token'), ('KTM_BRITETOR_URL_TRANS_RECORD', '" + services + "plxid/trans'), ('KTM_BRITETOR_TIMEOUT', '5000')",
            "Insert into MD.rpttemps (C, TEMPFILE) values ('KTM_PLXID_TOKEN', '" + BosBase.BUtils.AyCompress("{\"username\":\"pos63\",\"password\":\"secret\"}") + "')",
            "Insert into sysparams (C, sysvalue, paramClass) values ('TDHDBCONNECT', '" + BosBase.BUtils.AyCompress("SQLOledb,;127.0.0.1,;agas,;sa,;agas") + "', 0)");
        Execute(Agas, "Insert into P (I, C, N) values (5, '0800001', 'Xăng RON 95')");
        // MinRevert 500 here is the threshold the refund quote in the command tests is measured
        // against; the pump controller's address comes from its start.
        Station.Config = JObject.FromObject(new
        {
            POSID = "63", POSC = "212063", POSNAME = "CHXD 63", POSADD = "1 Đường A", COMCODE = "C01", COMNAME = "Công ty A", COMADD = "2 Đường B",
            E_PROVIDER = "Provider=SQLOLEDB", E_SERVER = "Server=.", E_DBNAME = Zaltalio, E_USERID = "User ID=sa", E_PWD = "Password=station",
            A_PROVIDER = "SQLOLEDB", A_SERVER = "127.0.0.1", A_DBNAME = "agas", A_USERID = "sa", A_PWD = "agas",
            A_HOSTIP = "127.0.0.1:" + Controller.Start(), A_ESERIAL = "ES-0001", A_PSERIAL = "PS-0001",
            KTMConfig = new
            {
                port = CommandPort.ToString(), MinRevert = 500, KTM_BRITETOR_ACCOUNT = new { },
                KTM_SOLRITO_URL_GET_TOKEN = services + "ereceipt/token", KTM_SOLRITO_ACCOUNT = "{\"username\":\"station63\",\"password\":\"pw\"}",
                KTM_SOLRITO_E_RECEIPT_URL = services + "ereceipt", KTM_SOLRITO_E_RECEIPT_SECRET_KEY = EReceipt.SecretKey = Pem.KeyPair()[1]
            }
        });
        EReceipt.Accounts["station63"] = "pw";

        var folder = Path.Combine(Data, "ServerManager");
        // The build output is found relative to the test binaries and copied, so its config files
        // can be rewritten without touching the build.
        Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../007_ServerManager/src/bin/Debug/net48")), folder);
        File.WriteAllText(Path.Combine(folder, "Config", "config.json"), new JObject
        {
            ["ZaltalioConfig"] = new JObject { ["zaltalioServerIP"] = "127.0.0.1", ["zaltalioServerPort"] = services.Port.ToString() },
            ["serverConfig"] = new JObject { ["createTransactionYourSelf"] = true }
        }.ToString());
        var config = XDocument.Load(Path.Combine(folder, "ServerManager.exe.config"));
        // Only these three keys change; every other setting keeps its copied value.
        foreach (var setting in config.Descendants("add"))
        {
            var key = (string)setting.Attribute("key");
            if (key == "SignalR_Port") setting.SetAttributeValue("value", PaymentPort);
            if (key == "Socket_host") setting.SetAttributeValue("value", "ws://127.0.0.1:" + HubPort);
            // A 200 ms scan interval lets new pump logs reach the hub within the hub test's wait.
            if (key == "LogScannerInterval") setting.SetAttributeValue("value", 200);
        }

        config.Save(Path.Combine(folder, "ServerManager.exe.config"));
        var start = new ProcessStartInfo("mono", "ServerManager.exe") { WorkingDirectory = folder, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        start.EnvironmentVariables["STANDIN_DATA_FOLDER"] = Data;
        // Lets mono resolve file paths without regard to case or separator style.
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        process = Process.Start(start);
        // The handlers run on other threads, so Output is locked on each write and read.
        process.OutputDataReceived += (_, e) => { lock (Output) Output.AppendLine(e.Data); };
        process.ErrorDataReceived += (_, e) => { lock (Output) Output.AppendLine(e.Data); };
        process.BeginOutputReadLine();
        process.BeginErrorReadLine();
        // Waits up to 600 × 50 ms, about 30 seconds, for the line naming the command port, and
        // shows the captured output if it never comes.
        Assert.True(Eventually(() => { lock (Output) return Output.ToString().Contains("ServerManager on port " + CommandPort); }, 600), Output.ToString());
    }

    public void Dispose()
    {
        if (!process.HasExited) process.Kill();
    }

    /// <summary>Sends lines to the command port and returns the answer lines.</summary>
    public string[] Command(params string[] lines)
    {
        using (var client = new TcpClient("127.0.0.1", CommandPort))
        using (var reader = new StreamReader(client.GetStream()))
        using (var writer = new StreamWriter(client.GetStream()) { AutoFlush = true })
        {
            // Each line is written and its one answer read before the next; ToArray runs the lazy
            // Select while the connection is still open.
            return lines.Select(line => { writer.WriteLine(line); return reader.ReadLine(); }).ToArray();
        }
    }

    /// <summary>
    /// Wraps the command in the envelope the server expects and parses its single answer line.
    /// </summary>
    public JObject Request(string command, object data) =>
        JObject.Parse(Command(JsonConvert.SerializeObject(new { commandCode = command, clienId = 1, requestData = data }))[0]);

    public ClientWebSocket Connect(string query)
    {
        var socket = new ClientWebSocket();
        // Wait makes a refused handshake throw here, wrapped in an AggregateException.
        socket.ConnectAsync(new Uri("ws://127.0.0.1:" + PaymentPort + "/" + query), CancellationToken.None).Wait();
        return socket;
    }

    public static JObject Receive(WebSocket socket)
    {
        var buffer = new byte[65536];
        // One receive of up to 64 KiB is parsed as the whole message; it is cancelled after 10
        // seconds.
        var result = socket.ReceiveAsync(new ArraySegment<byte>(buffer), new CancellationTokenSource(10000).Token).Result;
        return JObject.Parse(Encoding.UTF8.GetString(buffer, 0, result.Count));
    }

    /// <summary>
    /// Polls every 50 ms; the default of 100 tries gives about 5 seconds before returning false.
    /// </summary>
    public static bool Eventually(Func<bool> condition, int times = 100)
    {
        for (var i = 0; i < times; i++)
        {
            if (condition()) return true;
            Thread.Sleep(50);
        }

        return false;
    }

    public static void Execute(string database, params string[] statements)
    {
        using (var connection = new StandInConnection(database))
        {
            connection.Open();
            foreach (var sql in statements)
            {
                var command = connection.CreateCommand();
                command.CommandText = sql;
                command.ExecuteNonQuery();
            }
        }
    }

    public static object Scalar(string database, string sql)
    {
        using (var connection = new StandInConnection(database))
        {
            connection.Open();
            var command = connection.CreateCommand();
            command.CommandText = sql;
            return command.ExecuteScalar();
        }
    }

    /// <summary>
    /// Binding to port 0 lets the system pick a free port, which is read and released for the
    /// program to bind later.
    /// </summary>
    private static int FreePort()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    private static void Copy(string from, string to)
    {
        // Paths containing Logs are skipped; folders are made first so each copied file's folder
        // exists, and the root is made too when there are no subfolders.
        foreach (var directory in Directory.GetDirectories(from, "*", SearchOption.AllDirectories).Where(d => !d.Contains("Logs")))
            Directory.CreateDirectory(directory.Replace(from, to));
        Directory.CreateDirectory(to);
        foreach (var file in Directory.GetFiles(from, "*", SearchOption.AllDirectories).Where(f => !f.Contains("Logs")))
            File.Copy(file, file.Replace(from, to), true);
    }
}

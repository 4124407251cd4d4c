using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.WebSockets;
using System.Threading;
using Dapper;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Mediators;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Services;
using EvvaVio.WebSocketHandler;
using JALBEZA;
using Newtonsoft.Json.Linq;
using PumpControllerStandIn;
using SqlStandIn;

/// <summary>
/// One station as the host sets it going: the Container configured as ServerManager configures it, the
/// components and global data of ConfigurationProject, the WebSocketManager over a new stand-in station
/// database (pumps 1 and 2, shift CA1-2 open) and a new pump database, the pump controller stand-in, and two
/// POS clients (POS1, POS2) registered as a connection registers them.
/// </summary>
public sealed class Station
{
    public readonly PumpController Controller = new PumpController();
    public readonly string Zaltalio = "Database=evvavio_" + Guid.NewGuid().ToString("N");
    public readonly string Agas = "Database=agas_" + Guid.NewGuid().ToString("N");
    public readonly Guid Pos1, Pos2;
    public static readonly long Now = localsetting.SQLgetDate();

    public Station()
    {
        Controller.Pumps[1] = new AgasPump { Price = 23000 };
        Controller.Pumps[2] = new AgasPump { Price = 21000 };
        var configuration = Container.Configuration;
        configuration["POS_ID"] = "1";
        configuration["POS_CODE"] = "S01";
        configuration["POS_NAME"] = "CHXD 01";
        configuration["ZaltalioSqlCon"] = Zaltalio;
        configuration["AgasSqlCon"] = Agas;
        configuration["KTM_SYSTEM"] = 1;
        configuration["REQUIRED_AUTHENTICATE"] = false;
        configuration["Agas_Host"] = "127.0.0.1:" + Controller.Start();
        configuration["LogScannerInterval"] = "100";
        Execute(Zaltalio,
            "Insert into POS (I, C, N, Grp) values (1, 'S01', 'CHXD 01', 10)",
            "Insert into MD.P (I, C, N, CommonCode) values (5, '0800001', 'Xăng RON 95', 'green'), (6, '0800002', 'Dầu DO', 'yellow')",
            "Insert into Tank (I, P) values (1, 5), (2, 6)",
            "Insert into Pump (I, ShortN, Tank, TDHID, UseTDH, PStatus) values (1, 'V1', 1, 1, 1, 1), (2, 'V2', 2, 2, 1, 1)",
            "Insert into TPrice (T, D, SrcID, dstID, waterID, waterClass, I7) values ('PC1', " + (Now - 86400) + ", -1, 10, 5, 'P', 23000), ('PC1', " + (Now - 86400) + ", -1, 10, 6, 'P', 21000)",
            "Insert into WShift (I, C, Ca, POS, WDate, WStatus, WMan) values (7, 'CA1', 2, 1, " + (Now - 3600) + ", 0, '9')",
            "Insert into U2Staff (U, S) values (42, '9')",
            "Insert into Staff (I, N) values (9, 'Nguyễn Văn A')",
            // Transaction type 411, a sale on credit: its document header and its line on account 131101.
            "Insert into MD.CreditArea (I, CAcct) values (2, '131101'), (5, '131202')", "Insert into BOS.TT (I, C, CreditArea) values (6141, '411', 5)",
            "Insert into BOS.TTE (I, C, SrcClass) values (6142, '4111', 6143), (6144, '401', null)", "Insert into BOS.AY (I, C) values (6143, '131101')",
            "Insert into BOS.T2E (T, E, C, Integration, Dir, FinVal) values (6141, 6144, '0', 3, 1, 1), (6141, 6142, '1', 1, 1, 1)");
        var project = new ConfigurationProject();
        project.ComponentConfiguration();
        project.InitGlobalData();
        WebSocketManager.Start().Wait();
        Pos1 = Connect("POS1");
        Pos2 = Connect("POS2");
    }

    public Guid Connect(string device) =>
        Container.Resolve<IdentificationService>().ValidateConnected(null, device, ClientType.Pos, 0).Result.Item1;

    public ResponseBase Send(Guid connection, string command, object data = null) =>
        FunctionHandler.GetInstant().Invoke(connection, new ResponseBase { Command = command, Data = data == null ? null : JToken.FromObject(data) }).Result;

    public ClientManager<WebSocket> Client(Guid connection) => ConnectionManager<WebSocket>.GetInstant().GetConnection(connection);

    /// <summary>Empties the client's queue and returns what was in it.</summary>
    public List<object> Drain(Guid connection)
    {
        var items = new List<object>();
        while (Client(connection).Queue.TryDequeue(out var item)) items.Add(item);
        return items;
    }

    /// <summary>Frees the pump at the controller and at the service from whatever preset a test left on it.</summary>
    public void EndPreset(long pump)
    {
        Controller.Pumps[pump].Status = AgasPump.Ready;
        Controller.Pumps[pump].TxnId = null;
        WebSocketManager.CreateInstant().Execute<PumpConfig>(ServerAction.GetPumpWithPumpId, pump).Result.TxnIdPreset = null;
    }

    private static long lastPresetSecond;

    /// <summary>Waits for a second that no preset of a test has used: the service numbers a preset by its pump and second.</summary>
    public static void NewPresetSecond()
    {
        while (localsetting.SQLgetDate() <= lastPresetSecond) Thread.Sleep(50);
        lastPresetSecond = localsetting.SQLgetDate();
    }

    /// <summary>Waits up to five seconds for the condition.</summary>
    public static bool Eventually(Func<bool> condition)
    {
        for (var i = 0; i < 100; i++)
        {
            if (condition()) return true;
            Thread.Sleep(50);
        }

        return false;
    }

    /// <summary>A sale of the controller on the pump: its UnitLog row in the shift CA1-2.</summary>
    public void PumpLog(string txnId, long pump, double amount, double volume) =>
        Execute(Agas, "Insert into UnitLog (I, Pos, PumpId, ProductCode, Amount, Volume, SalePrice, Time, StartTime, AyDate, workPeriodId, TxnId, WsId, WsCode, Flag) values (" +
                      txnId + ", 1, " + pump + ", '0800001', " + amount + ", " + volume + ", 23000, '" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "', " + Now + ", " + Now + ", 'CA1-2', '" + txnId + "', 7, 'CA1-2', 1)");

    public void Execute(string database, params string[] statements)
    {
        using (var connection = new StandInConnection(database))
        {
            foreach (var sql in statements) connection.Execute(sql);
        }
    }

    public List<T> Query<T>(string database, string sql) where T : class
    {
        using (var connection = new StandInConnection(database)) return connection.Query<T>(sql).ToList();
    }

    public T Scalar<T>(string database, string sql)
    {
        using (var connection = new StandInConnection(database)) return connection.ExecuteScalar<T>(sql);
    }
}

/*
 * Each test sends one command as a registered POS client and checks what it did. A test checks the
 * response, rows in the station or pump database, the station cache, or the items queued to a
 * client. Every class in the "station" collection shares one Station, so pump links, focus and
 * logs left by one test are still there in the next. That is why several tests set up their own
 * state first. Effects that wait on the service picking up a new UnitLog row are polled with
 * Station.Eventually rather than checked at once.
 */
using System.Collections.Generic;
using System.Linq;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.Transaction;
using EvvaVio.Observer.UnitLogSubject;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using PumpControllerStandIn;
using Xunit;

/// <summary>
/// xUnit builds one Station for every class marked [Collection("station")] and runs those classes
/// one after another, never in parallel.
/// </summary>
[CollectionDefinition("station")]
public class StationCollection : ICollectionFixture<Station>
{
}

/// <summary>
/// Pumps and shift, pump-log handling and the command list, each sent by a registered POS client
/// through FunctionHandler.Invoke.
/// </summary>
[Collection("station")]
public class PumpCommandTests
{
    private readonly Station station;

    public PumpCommandTests(Station station)
    {
        this.station = station;
    }

    /// <summary>
    /// Turns whatever object a response carries in Data into T by a round trip through JSON, so a
    /// test need not know the runtime type the handler put there.
    /// </summary>
    private static T Data<T>(ResponseBase response) => JToken.FromObject(response.Data).ToObject<T>();

    [Fact]
    public void UpdatePumpConfigLinksTheDeviceToThePumpsSentAndUnlinksTheOthers()
    {
        Assert.Equal(Response.Success.Code, station.Send(station.Pos1, "ChangePumpConfig", new[] { 1L, 2L }).Code);
        // Dapper gives untyped rows that implement IDictionary<string, object>, hence the cast to
        // read the Pumps column by name.
        Assert.Equal(new long[] { 1, 2 }, station.Query<object>(station.Zaltalio, "Select Pumps from Device2Pump where DeviceId = 'POS1' order by Pumps").Cast<IDictionary<string, object>>().Select(row => (long)row["Pumps"]));

        // Sending only pump 2 must remove the link to pump 1, so exactly one row is left.
        station.Send(station.Pos1, "ChangePumpConfig", new[] { 2L });
        Assert.Equal(2L, station.Scalar<long>(station.Zaltalio, "Select Pumps from Device2Pump where DeviceId = 'POS1'"));
        Assert.Equal(1L, station.Scalar<long>(station.Zaltalio, "Select count(*) from Device2Pump where DeviceId = 'POS1'"));
        // The answer holds every pump sent, the one already linked too.
        Assert.Equal(new long[] { 1, 2 }, Data<List<PumpConfig>>(station.Send(station.Pos1, "ChangePumpConfig", new[] { 1L, 2L })).Select(p => p.PumpId));
    }

    [Fact]
    public void GetPumpConfigFromAgasGivesTheDevicesPumpsWithTheControllersPricesAndStatuses()
    {
        // Links both pumps again, because an earlier test on the shared station may have left POS1
        // with fewer.
        station.Send(station.Pos1, "ChangePumpConfig", new[] { 1L, 2L });
        // Makes pump 2 report a pumping status; the finally block puts it back to Ready so later
        // tests see an idle controller.
        station.Controller.Pumps[2].Status = AgasPump.Pumping;
        try
        {
            var pumps = Data<List<PumpConfig>>(station.Send(station.Pos1, "GetPumpConfigFromAgas"));
            // Prices 23000 and 21000 are the ones the Station constructor gave the controller's
            // pumps, so they come from the controller, not the station database.
            Assert.Equal(new[] { "1:23000:1", "2:21000:2" }, pumps.Select(p => $"{p.PumpId}:{p.SalePrice}:{p.AgasStatus}"));
            Assert.Equal("Vòi đang bơm", pumps[1].AgasStatusDescription);
        }
        finally
        {
            station.Controller.Pumps[2].Status = AgasPump.Ready;
        }

        // A device linked to no pump gets an empty list without asking the controller.
        Assert.Empty(Data<List<PumpConfig>>(station.Send(station.Connect("POS9"), "GetPumpConfigFromAgas")));
    }

    [Fact]
    public void GetConnectionStateGivesTheClientsFocusAndItsPumpsAndShift()
    {
        var state = JObject.FromObject(station.Send(station.Pos2, "GetConnectionState").Data);
        Assert.Equal(station.Pos2.ToString(), (string)state["ConnectionId"]);
        Assert.Equal("POS2", (string)state["DeviceId"]);
        Assert.Equal("CA1", (string)state["Data"]["Shift"]["WorkShiftCode"]);
    }

    [Fact]
    public void UpdateServerConfigSendsThePumpsAndShiftToTheOtherClients()
    {
        // Both queues are emptied first so that only what UpdateServerConfig queues is counted
        // below.
        station.Drain(station.Pos1);
        station.Drain(station.Pos2);
        Assert.Equal(Response.Success.Code, station.Send(station.Pos1, "UpdateServerConfig", new { WorkShift = new { WorkShiftCode = "CA1", WorkShiftNo = 2 } }).Code);

        // The sender gets no copy of its own broadcast.
        Assert.DoesNotContain(station.Drain(station.Pos1), item => (item as ResponseBase)?.Command == "UpdateServerConfig");
        var sent = station.Drain(station.Pos2).OfType<ResponseBase>().Single(item => item.Command == "UpdateServerConfig");
        // Two pumps, because the station is set up with pumps 1 and 2.
        Assert.Equal(2, JObject.FromObject(sent.Data)["Pumps"].Count());
    }

    [Fact]
    public void ANewPumpLogReachesTheClientsThatWatchItsPump()
    {
        station.Send(station.Pos2, "ChangePump", new { OldPump = 0, NewPump = 2 });
        // Whatever the pump change queued is drained and thrown away, so the next wait sees only
        // the pump log.
        Assert.True(Station.Eventually(() => station.Drain(station.Pos2).Count > 0));
        // A new UnitLog row is found by the service's log scanner, polled every 100 ms as
        // configured in Station, so its arrival is awaited.
        station.PumpLog("2001", 2, 230000, 10);
        Assert.True(Station.Eventually(() => station.Drain(station.Pos2).OfType<PumpLogsSubject>().Any(subject => subject.GetLogs().Any(log => log.TxnId == "2001"))));
        Assert.Equal(2, station.Client(station.Pos2).PumpFocus);
    }

    [Fact]
    public void AssignToHandleTakesTheLogAndRemoveAssignedReleasesIt()
    {
        station.PumpLog("2002", 1, 46000, 2);
        // Retried because AssignToHandle only succeeds once the scanner has turned the UnitLog row
        // into a cached log.
        Assert.True(Station.Eventually(() => station.Send(station.Pos1, "AssignToHandle", new { TxnId = "2002", TranType = 0 }).Code == Response.Success.Code));
        var log = StationLog("2002");
        Assert.Equal(station.Pos1, log.ConnectionFocus);

        // A log whose payment another connected client has started stays with that client.
        station.Send(station.Pos1, "AssignToHandle", new { TxnId = "2002", TranType = 3 });
        // A second client with the same transaction type must not take the log from POS1.
        station.Send(station.Pos2, "AssignToHandle", new { TxnId = "2002", TranType = 3 });
        Assert.Equal(station.Pos1, log.ConnectionFocus);

        Assert.Equal(Response.Success.Code, station.Send(station.Pos1, "RemoveAssigned", "2002").Code);
        Assert.NotEqual(station.Pos1, log.ConnectionFocus);
        // An unknown transaction id fails with an error message instead of a success code.
        Assert.Equal("Mã log không hợp lệ", station.Send(station.Pos1, "RemoveAssigned", "9999").Message);
    }

    [Fact]
    public void UpdateLicenceIdWritesThePlateOnTheLogsPayment()
    {
        station.PumpLog("2003", 1, 23000, 1);
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, licenseid) values ('2003', 3, '/')");
        // The payment row already exists; retrying waits only for the log itself to appear.
        Assert.True(Station.Eventually(() => station.Send(station.Pos1, "UpdateLicenceId", new { LicenceId = "29A12345", TxnId = "2003" }).Code == Response.Success.Code));
        Assert.Equal("29A12345", station.Scalar<string>(station.Agas, "Select licenseid from PayLog where TxnId = '2003'"));
    }

    [Fact]
    public void GetQuotaByTxnIdAndGetHistoryQuotaReadTheQuotaLogsOfTheShift()
    {
        station.PumpLog("2004", 1, 115000, 5);
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, CalAmt, PayPrice, terminalid, WSId, licenseid, CreditCust) values ('2004', 5, 115000, 23000, 'POS1', 'CA1-2', '29A55555', '77')");

        var quota = Data<PumpLog>(station.Send(station.Pos1, "GetQuotaByTxnId", "2004"));
        // CalAmt, licenseid and CreditCust come back as AmountCal, LicensePlate and CreditCustId.
        Assert.Equal("115000:29A55555:77", $"{quota.AmountCal}:{quota.LicensePlate}:{quota.CreditCustId}");
        // A transaction with no quota payment row answers with null Data.
        Assert.Null(station.Send(station.Pos1, "GetQuotaByTxnId", "2001").Data);

        Assert.Contains(Data<List<PumpLog>>(station.Send(station.Pos1, "GetHistoryQuota", 60)), log => log.TxnId == "2004");
        // The payment names terminal POS1, so POS2's history leaves it out.
        Assert.DoesNotContain(Data<List<PumpLog>>(station.Send(station.Pos2, "GetHistoryQuota", 60)), log => log.TxnId == "2004");
    }

    [Fact]
    public void GetCommandListNamesEachCommandAsAClientSendsIt()
    {
        var commands = Data<List<ResponseBase>>(station.Send(station.Pos1, "GetCommandList")).Select(command => command.Command).ToList();
        Assert.Contains("ChangePumpConfig", commands);
        Assert.Contains("GetCustomerWithId", commands);
        Assert.Contains("RemoveInvoiceInfo", commands);
        // The list uses the names clients send, such as ChangePumpConfig, and leaves out the list
        // command itself.
        Assert.DoesNotContain("UpdatePumpConfig", commands);
        Assert.DoesNotContain("GetCommandList", commands);
    }

    [Fact]
    public void AnUnknownCommandIsAnsweredAsAFailure()
    {
        var response = station.Send(station.Pos1, "NoSuchCommand");
        Assert.Equal("NoSuchCommand", response.Command);
        // The unknown name is echoed back with the system-error code, and the next line shows the
        // connection still answers normally.
        Assert.Equal(Response.SystemError.Code, response.Code);
        Assert.Equal(Response.Success.Code, station.Send(station.Pos1, "GetConnectionState").Code);
    }

    /// <summary>
    /// Reads the log from the shared StationCache singleton by its transaction id.
    /// </summary>
    private static PumpLog StationLog(string txnId) => EvvaVio.Config.StationCache.Instance().Get<PumpLog>(txnId);
}

using System.Linq;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// The start, a client's connection and the central hub, on the running ServerManager.exe.
/// </summary>
[Collection("server")]
public class StartTests
{
    private readonly Host host;

    public StartTests(Host host)
    {
        this.host = host;
    }

    [Fact]
    public void TheCommandPortAnswersEveryLineAndRoutesOnlyTheCommandsItHolds()
    {
        // All three lines go over one connection and each gets its own answer: invalid JSON and a
        // command the port does not route both give 31, while a known command gives 00.
        var answers = host.Command("not json", "{\"commandCode\":\"zaltalio_paymentresult\",\"requestData\":{}}", "{\"commandCode\":\"zaltalio_pumpcompleterequest\",\"requestData\":{\"pumptrantype\":\"0\",\"txnid\":1}}");
        Assert.Equal("31", (string)JObject.Parse(answers[0])["responseCode"]);
        Assert.Equal("31", (string)JObject.Parse(answers[1])["responseCode"]);
        Assert.Equal("00", (string)JObject.Parse(answers[2])["responseCode"]);
    }

    [Fact]
    public void APosClientConnectsWithItsDeviceTokenAndOneWithoutIsRefused()
    {
        // A POS client (clientType 0) with a device token is accepted; its first message is
        // InitConnection carrying shift CA1 seeded by Host.
        using (var socket = host.Connect("?token=POS1&clientType=0&pump=0"))
        {
            var init = Host.Receive(socket);
            Assert.Equal("InitConnection", (string)init["Command"]);
            Assert.Equal("CA1", (string)init["Data"]["posState"]["Shift"]["WorkShiftCode"]);

            var request = Encoding.UTF8.GetBytes("{\"Command\":\"GetConnectionState\"}");
            socket.SendAsync(new System.ArraySegment<byte>(request), WebSocketMessageType.Text, true, CancellationToken.None).Wait();
            var state = Host.Receive(socket);
            Assert.Equal("POS1", (string)state["Data"]["DeviceId"]);
        }

        // Without a token the handshake is refused, and Wait rethrows the failure wrapped in an
        // aggregate exception, hence ThrowsAny.
        Assert.ThrowsAny<System.Exception>(() => host.Connect("?clientType=0"));
    }

    [Fact]
    public void TheHubReceivesThePumpLogsOfThePumps()
    {
        // The new UnitLog row is picked up by the server's log scan, set by the host to run every
        // 200 ms.
        Host.Execute(Host.Agas, "Insert into UnitLog (I, Pos, PumpId, ProductCode, Amount, Volume, SalePrice, Time, StartTime, AyDate, workPeriodId, TxnId, WsId, WsCode, Flag) values (9001, 1, 1, '0800001', 46000, 2, 23000, '" +
                                System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "', " + Host.Now + ", " + Host.Now + ", 'CA1-2', '9001', 7, 'CA1-2', 1)");
        // Up to 200 polls of 50 ms, about 10 seconds, for any hub message carrying this TxnId.
        Assert.True(Host.Eventually(() => Hub.Received.Values.SelectMany(messages => messages)
            .Any(message => (string)message["Command"] == "SendPumpLogCommand" && message["Data"].Any(log => (string)log["TxnId"] == "9001")), 200));
    }
}

using EvvaVio.Config;
using EvvaVio.Model.Storage;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using Xunit;

/// <summary>
/// E8: a POS client takes a pump for a quota transaction, sets it up to issue the e-invoice, and stops it.
/// </summary>
[Collection("station")]
public class QuotaTests
{
    private readonly Station station;

    public QuotaTests(Station station)
    {
        this.station = station;
    }

    [Fact]
    public void AQuotaTransactionHoldsThePumpForTheDeviceUntilItIsStopped()
    {
        var client = station.Connect("POS8");
        var store = JObject.FromObject(station.Send(client, "CreateQuotaTransaction", 2).Data);
        Assert.Equal("POS8|2|" + client, store["DeviceId"] + "|" + store["PumpId"] + "|" + store["ConnectionId"]);
        Assert.Equal(2, station.Client(client).PumpFocus);

        Assert.Equal(Response.Success.Code, station.Send(client, "SetupAutoCreateInvoice", new { TaxInfo = new { TaxNumber = "0101234567" } }).Code);
        var saved = StationCache.Instance().Get<PresetDataStore>("Quota_2");
        Assert.True(saved.IsExportInvoice);
        Assert.Equal("0101234567", saved.TaxInfo.TaxNumber);

        Assert.Equal(Response.Success.Code, station.Send(client, "StopQuotaTransaction", 2).Code);
        Assert.Null(StationCache.Instance().Get<PresetDataStore>("Quota_2"));
        Assert.Equal(0, station.Client(client).PumpFocus);
    }
}

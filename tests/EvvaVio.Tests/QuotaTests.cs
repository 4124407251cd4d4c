using System.Collections.Generic;
using System.Linq;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Storage;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using PumpControllerStandIn;
using Xunit;

/// <summary>
/// A POS client takes a pump for a quota transaction, sets it up to issue the e-invoice, and stops it;
/// a contract customer's preset goes to the pump controller and, once the controller has logged it, is
/// settled with the promotion of its payment type.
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
        // A device no other test uses, so it starts with no focus or quota.
        var client = station.Connect("POS8");
        var store = JObject.FromObject(station.Send(client, "CreateQuotaTransaction", 2).Data);
        Assert.Equal("POS8|2|" + client, store["DeviceId"] + "|" + store["PumpId"] + "|" + store["ConnectionId"]);
        Assert.Equal(2, station.Client(client).PumpFocus);

        Assert.Equal(Response.Success.Code, station.Send(client, "SetupAutoCreateInvoice", new { TaxInfo = new { TaxNumber = "0101234567" } }).Code);
        // The setup is saved on the quota's cache entry, keyed by pump 2.
        var saved = StationCache.Instance().Get<PresetDataStore>("Quota_2");
        Assert.True(saved.IsExportInvoice);
        Assert.Equal("0101234567", saved.TaxInfo.TaxNumber);

        Assert.Equal(Response.Success.Code, station.Send(client, "StopQuotaTransaction", 2).Code);
        // Stopping removes the cache entry and sets the device's focus back to 0.
        Assert.Null(StationCache.Instance().Get<PresetDataStore>("Quota_2"));
        Assert.Equal(0, station.Client(client).PumpFocus);
    }

    /// <summary>
    /// BritetorId matches the PLXID of the customer SeedContract writes.
    /// </summary>
    private static readonly object Contract = new { BritetorId = "B90", CustomerType = CustomerType.StationDebt };
    private static bool seeded;

    private void SeedContract()
    {
        // The static flag makes the inserts run once per test run on the shared database,
        // whichever test calls first.
        if (seeded) return;
        seeded = true;
        // Writes customer 90 with a contract at POS 1 valid a day either side of now and a 300000
        // limit. It also books a 50000 debit on 131101 and adds a promotion giving 200 off product
        // 5 for payment type 5.
        station.Execute(station.Zaltalio,
            "Insert into v_Customer (I, C, PLXID, TaxCode, N, Address) values (90, 'KH90', 'B90', '1234567893', 'Công ty B', 'Hà Nội')",
            "Insert into v_Cust2POS (I, Cust, POS, Role, CreditI, CPeriod, DateFrom, DateTo, Stopper, CLimit) values (9090, 90, 1, 5, 77, 30, " + (Station.Now - 86400) + ", " + (Station.Now + 86400) + ", '1', 300000)",
            "Insert into GL2011 (D, Sub, Acct, DstID, Fin, CnoDr, CnoCr) values (" + (Station.Now - 3600) + ", 90, '131101', 1, 1, 50000, 0)",
            "Insert into MD.DiscountEvent (I, C, N, Target, Status, EffDate, ExpDate) values (90, 'KM90', 'Giảm giá', 2, 1, " + (Station.Now - 86400) + ", " + (Station.Now + 86400) + ")",
            "Insert into MD.ProductDiscount (DiscountEvent, P, PayMethod, DiscountType, DiscountValue, DiscountTriggers, MinVal, MaxVal, Status) values (90, 5, 5, 1, 200, 1, 0, 100, 1)");
    }

    [Fact]
    public void APresetOfAContractCustomerIsSettledWithItsPromotionOnceTheControllerHasLoggedIt()
    {
        SeedContract();
        InvoiceTests.Seed(station);
        var client = station.Connect("POS9");
        // Waits so this preset on pump 1 cannot share a number with a preset another test made in
        // the same second.
        Station.NewPresetSecond();
        station.Send(client, "PresetPumpLogWithoutSession", new { PumpId = 1, Amount = 230000, Price = 23000, RealityPrice = 23000, License = "30A12345", BritetorInfo = Contract });
        var pump = station.Controller.Pumps[1];
        Assert.True(Station.Eventually(() => pump.Status == AgasPump.Preset));
        var txnId = pump.TxnId;
        // TrType 411 is the credit-sale type set up by Station; the row is written before the
        // controller logs any sale.
        Assert.True(Station.Eventually(() => station.Scalar<string>(station.Agas, "Select T || '|' || TrType || '|' || CalAmt || '|' || CustCode from PayLog where TxnId = '" + txnId + "'") == "5|411|230000|B90"));

        // The controller ends the preset at 10 litres (230000): 200 a litre off for payment type 5.
        pump.Status = AgasPump.Ready;
        // Freeing the pump and clearing its id lets the UnitLog row be taken as the end of the
        // preset.
        pump.TxnId = null;
        station.PumpLog(txnId, 1, 230000, 10);
        // 230000 less 10 litres at 200 off each gives 228000.
        Assert.True(Station.Eventually(() => station.Scalar<double>(station.Agas, "Select CalAmt from PayLog where TxnId = '" + txnId + "'") == 228000));
        // The payment is tied to the log of the same id, with a discount of 10 × 200 = 2000.
        Assert.Equal(txnId + "|2000", station.Scalar<string>(station.Agas, "Select LogId || '|' || DiscountAmt from PayLog where TxnId = '" + txnId + "'"));
        Assert.Contains(station.Drain(client).OfType<ResponseBase>(), item => item.Command == Commands.PumpLogPresetReturn && item.Code == Response.Success.Code);
        // EINV is filled in later, once an e-invoice is issued for the settled payment.
        Assert.True(Station.Eventually(() => station.Scalar<string>(station.Agas, "Select EINV from PayLog where TxnId = '" + txnId + "'") != null));
    }

    [Fact]
    public void APresetIsRefusedWithoutTheCustomerOrOverItsContractLimit()
    {
        SeedContract();
        var client = station.Connect("POS10");
        // No customer data at all is refused first.
        station.Send(client, "PresetPumpLogWithoutSession", new { PumpId = 1, Amount = 46000, Price = 23000, RealityPrice = 23000 });
        // 300000 less the 50000 owed leaves 250000.
        station.Send(client, "PresetPumpLogWithoutSession", new { PumpId = 1, Amount = 260000, Price = 23000, RealityPrice = 23000, BritetorInfo = Contract });
        var results = new List<ResponseBase>();
        // Each Drain empties the queue, so replies are gathered across polls until both arrive.
        Assert.True(Station.Eventually(() => { results.AddRange(station.Drain(client).OfType<ResponseBase>()); return results.Count >= 2; }));
        Assert.Equal(new[] { "Thiếu thông tin định danh", "Vượt hạn mức Hợp đồng: số tiền 250000" }, results.Select(result => result.Message));
        // Neither refused preset reached the controller, so pump 1 stays Ready.
        Assert.Equal(AgasPump.Ready, station.Controller.Pumps[1].Status);
    }

    [Fact]
    public void PresetPumpLogPresetsThePumpForTheCustomerIdentifiedOnIt()
    {
        LoyaltyTests.Seed(station);
        var client = station.Connect("POS13");
        station.Send(client, "CreateQuotaTransaction", 2);
        var pump = station.Controller.Pumps[2];
        try
        {
            station.Send(client, "GetBritetorInfo", new { TypeSearching = "9", ValueSearching = "6200002", PumpId = 2, IsQuotaRequest = true, IsRequireDebt = true, License = "43C67890" });
            Station.NewPresetSecond();
            // The preset carries no customer; the customer found by GetBritetorInfo on this
            // connection is used.
            station.Send(client, "PresetPumpLog", new { PumpId = 2, Amount = 42000, Price = 21000, RealityPrice = 21000 });
            Assert.True(Station.Eventually(() => pump.Status == AgasPump.Preset));
            var txnId = pump.TxnId;
            // Waits until the cached log records payment type 5.
            Assert.True(Station.Eventually(() => StationCache.Instance().Get<EvvaVio.Model.Transaction.PumpLog>(txnId)?.PaymentType == 5));
            Assert.Equal("5|006200002|43C67890", station.Scalar<string>(station.Agas, "Select T || '|' || CustCode || '|' || licenseid from PayLog where TxnId = '" + txnId + "'"));
        }
        finally
        {
            // Frees pump 2 at the controller and the service and ends the quota, so later tests
            // find the pump free.
            station.EndPreset(2);
            station.Send(client, "StopQuotaTransaction", 2);
        }
    }
}

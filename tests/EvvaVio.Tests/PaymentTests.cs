/*
 * The constructor runs before every test. It sets Container.Configuration for the QR payment hub
 * and replaces the bank URL rows in MD.SysParams with the Server's /bank endpoints, deleting them
 * first so that repeated runs do not duplicate them. Each test sets QR_OFF itself: true makes
 * CreateQr build the QR locally, false sends it to Bank. Bank's Orders and MarkPaid let a test act
 * as the bank. Results are checked in Agas's PayLog and the cached PumpLog; tests that change hub
 * settings or preset a pump undo that in finally.
 */
using System;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Mediators;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Storage;
using EvvaVio.Model.Transaction;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using PumpControllerStandIn;
using ServicesStandIn;
using Xunit;

/// <summary>
/// QR payment (CreateQr, CheckOrder) and ConfirmPayment, sent by a registered POS client through
/// FunctionHandler.Invoke; the bank is the services stand-in's (Bank.cs), reached through MD.SysParams.
/// </summary>
[Collection("station")]
public class PaymentTests
{
    private readonly Station station;

    public PaymentTests(Station station)
    {
        this.station = station;
        var configuration = Container.Configuration;
        configuration["RequireQrPurpose"] = true;
        configuration["QRCODE_DURATION"] = 0;
        configuration["PAYMENT_HUB_NAME"] = "MB";
        // URL_CREATE_QR_NAME and URL_CHECK_ORDER_NAME hold MD.SysParams keys, not URLs; the rows
        // inserted below map those keys to the Server's endpoints.
        configuration["URL_CREATE_QR_NAME"] = "bank_create_qr";
        configuration["URL_CHECK_ORDER_NAME"] = "Bank_check_order";
        configuration["BANK_ID"] = "970422";
        configuration["TERMINAL_ID"] = "S01QR";
        var bank = Server.Start();
        station.Execute(station.Zaltalio, "Delete from MD.SysParams where C in ('bank_create_qr', 'Bank_check_order', 'bank_refund_url')",
            "Insert into MD.SysParams (C, sysvalue) values ('bank_create_qr', '" + bank + "/bank/qr'), ('Bank_check_order', '" + bank + "/bank/order'), ('bank_refund_url', '" + bank + "/bank/refund')");
    }

    /// <summary>
    /// Reads the response's Data as T, such as QrCodeInfo, through a JSON round trip.
    /// </summary>
    private static T Data<T>(EvvaVio.Model.Communicate.ResponseBase response) => JToken.FromObject(response.Data).ToObject<T>();

    private static PumpLog StationLog(string txnId) => StationCache.Instance().Get<PumpLog>(txnId);

    [Fact]
    public void CreateQrOfflineGivesTheQrOfTheAmountAndKeepsItOnThePayment()
    {
        Container.Configuration["QR_OFF"] = true;
        station.PumpLog("4001", 1, 46000, 2);
        Assert.True(Station.Eventually(() => StationLog("4001") != null));

        var qr = Data<QrCodeInfo>(station.Send(station.Pos1, "CreateQr", "4001"));
        Assert.StartsWith("000201010212", qr.QrCode);
        Assert.Contains("540546000", qr.QrCode);
        Assert.Contains("0806" + "1 4001", qr.QrCode);
        // The local QR is kept on 4001's PayLog row with T '3' while PayState is still null,
        // before any payment.
        Assert.Equal(qr.QrCode, station.Scalar<string>(station.Agas, "Select QrCode from PayLog where TxnId = '4001' and T = '3' and PayState is null"));

        // A log read back with its unpaid QR (as after a restart) gets that QR again.
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, QrCode, AccountNumber) values ('4007', 3, '00020101-4007', 'S01QR000001')");
        station.PumpLog("4007", 1, 46000, 2);
        Assert.True(Station.Eventually(() => StationLog("4007") != null));
        Assert.Equal("00020101-4007", Data<QrCodeInfo>(station.Send(station.Pos1, "CreateQr", "4007")).QrCode);
    }

    [Fact]
    public void CreateQrIsRefusedForASoldOrPaidLogAndUnder1000Vnd()
    {
        Container.Configuration["QR_OFF"] = true;
        station.PumpLog("4002", 1, 23000, 1);
        station.PumpLog("4003", 1, 23000, 1);
        // 4004's 900 is below the 1000 minimum, 4002 already has a SaleLog row, and 4003 has a
        // paid PayLog row.
        station.PumpLog("4004", 1, 900, 0.04);
        Assert.True(Station.Eventually(() => StationLog("4002") != null && StationLog("4003") != null && StationLog("4004") != null));
        station.Execute(station.Zaltalio, "Insert into SaleLog (TxnId) values (4002)");
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, PayState) values ('4003', 3, '00')");

        Assert.Equal("Log bơm đã được hệ thống xuất hóa đơn", station.Send(station.Pos1, "CreateQr", "4002").Message);
        Assert.Equal("Log bơm đã được thanh toán", station.Send(station.Pos1, "CreateQr", "4003").Message);
        // Refusing 4003 also sets the cached log's PaymentState to PaymentSuccess from its paid
        // PayLog row.
        Assert.Equal(PaymentEnums.PaymentSuccess, StationLog("4003").PaymentState);
        var refused = station.Send(station.Pos1, "CreateQr", "4004");
        Assert.Equal(Response.QrFailed.Code, refused.Code);
        Assert.Equal("Số tiền tối thiểu để giao dịch là 1.000 VND", refused.Message);
    }

    [Fact]
    public void CheckOrderOfABankQrMarksThePaymentPaidOnlyOnceTheBankHasIt()
    {
        Container.Configuration["QR_OFF"] = false;
        station.PumpLog("4005", 2, 42000, 2);
        Assert.True(Station.Eventually(() => StationLog("4005") != null));

        // With QR_OFF false, the QR and account number come from the order Bank created for 4005.
        var qr = Data<QrCodeInfo>(station.Send(station.Pos1, "CreateQr", "4005"));
        Assert.Equal(Bank.Orders["4005"].QrCode, qr.QrCode);
        Assert.Equal(Bank.Orders["4005"].AccountNumber, qr.AccountNumber);

        // Before MarkPaid, CheckOrder answers unpaid and PayState stays null.
        Assert.Equal("Giao dịch chưa được thanh toán", station.Send(station.Pos1, "CheckOrder", "4005").Message);
        Assert.Null(station.Scalar<string>(station.Agas, "Select PayState from PayLog where TxnId = '4005'"));

        // MarkPaid returns the bank's reference. After CheckOrder it is stored as PayRefNo with
        // PayAmt 42000 and PayState 00, and as the cached log's FtCode.
        var ftCode = Bank.MarkPaid("4005");
        Assert.Equal(Response.Success.Code, station.Send(station.Pos1, "CheckOrder", "4005").Code);
        Assert.Equal("00", station.Scalar<string>(station.Agas, "Select PayState from PayLog where TxnId = '4005' and PayRefNo = '" + ftCode + "' and PayAmt = 42000"));
        Assert.Equal(ftCode, StationLog("4005").FtCode);

        // A log whose QR the bank never issued gets the bank's own answer for it.
        station.PumpLog("4006", 2, 42000, 2);
        Assert.True(Station.Eventually(() => StationLog("4006") != null));
        // The station wraps the bank's code 01 and text as "[Lỗi ngân hàng: code] : text".
        Assert.Equal("[Lỗi ngân hàng: 01] : Không tìm thấy giao dịch", station.Send(station.Pos1, "CheckOrder", "4006").Message);
    }

    [Fact]
    public void CreateQrAndCheckOrderGoThroughTheLoyaltyPaymentHubWhenItIsTheStationsHub()
    {
        LoyaltyTests.Seed(station);
        var hub = Server.Start();
        // BRITETOR_POS2_PARAMS holds AyCompress-ed JSON, and its channelId S01HUB reaches Bank as
        // the order's Terminal.
        station.Execute(station.Zaltalio, "Insert into MD.SysParams (C, sysvalue) values ('hub_create_qr', '" + hub + "/hub/qr'), ('hub_check_order', '" + hub + "/hub/order')",
            "Insert into MD.RPTTEMPS (C, TEMPFILE) values ('BRITETOR_POS2_PARAMS', '" + BosBase.BUtils.AyCompress("{\"channelId\":\"S01HUB\",\"ccy\":\"VND\",\"partnerId\":\"P01\"}") + "')");
        var configuration = Container.Configuration;
        configuration["QR_OFF"] = false;
        configuration["PAYMENT_HUB_NAME"] = "BRITETOR";
        configuration["URL_CREATE_QR_NAME"] = "hub_create_qr";
        configuration["URL_CHECK_ORDER_NAME"] = "hub_check_order";
        try
        {
            station.PumpLog("4008", 2, 42000, 2);
            Assert.True(Station.Eventually(() => StationLog("4008") != null));
            var qr = Data<QrCodeInfo>(station.Send(station.Pos1, "CreateQr", "4008"));
            Assert.Equal(Bank.Orders["4008"].QrCode + "|S01HUB", qr.QrCode + "|" + Bank.Orders["4008"].Terminal);

            // Through the hub, an unpaid order comes back as bank code 840 rather than the direct
            // bank's plain unpaid message.
            Assert.Equal("[Lỗi ngân hàng: 840] : Giao dịch chưa được thanh toán", station.Send(station.Pos1, "CheckOrder", "4008").Message);
            var ftCode = Bank.MarkPaid("4008");
            Assert.Equal(Response.Success.Code, station.Send(station.Pos1, "CheckOrder", "4008").Code);
            Assert.Equal("00", station.Scalar<string>(station.Agas, "Select PayState from PayLog where TxnId = '4008' and PayRefNo = '" + ftCode + "'"));
        }
        finally
        {
            // Only the hub keys are restored; QR_OFF stays false, which is harmless because every
            // test here sets it first.
            configuration["PAYMENT_HUB_NAME"] = "MB";
            configuration["URL_CREATE_QR_NAME"] = "bank_create_qr";
            configuration["URL_CHECK_ORDER_NAME"] = "Bank_check_order";
        }
    }

    [Fact]
    public void ConfirmPaymentOfAFuelOrderMarksThePaymentPaidAndPresetsItsPumpWhoseEndNotifiesTheOrder()
    {
        Container.Configuration["QR_OFF"] = true;
        Container.Configuration["NOTIFY_ORDER_URL"] = Server.Start() + "/order/notify";
        Orders.Held["DH4006"] = new JObject { ["orderCode"] = "DH4006", ["paymentStatus"] = 0 };
        var pos = station.Connect("POS7");
        station.Send(pos, "ChangePump", new { OldPump = 0, NewPump = 1 });
        // The pump's preset store as CreateQuotaTransaction leaves it.
        WebSocketManager.CreateInstant().Execute<object>(ServerAction.UpdateDataWithKey, "Quota_1", new PresetDataStore { PumpId = 1, DeviceId = "POS7", ConnectionId = pos }).Wait();
        try
        {
            Station.NewPresetSecond();
            // 115000 at 23000 is 5 litres, the amount the log later reports, so the preset ends at
            // the full amount paid.
            var order = Data<QrCodeInfo>(station.Send(pos, "CreateNewOrder", new CreateOrderRequest
            {
                OrderType = OrderType.FuelOrder, PaymentType = PaymentType.QrCode,
                PresetRequest = new PresetRequest { PumpId = 1, Amount = 115000, Price = 23000, RealityPrice = 23000, OrderCode = "DH4006" }
            }));

            // ConfirmPayment with PaymentType 3 and reference FT4006 marks the log paid, presets
            // pump 1 under the order's TxnId and returns that TxnId as Data.
            var confirmed = station.Send(pos, "ConfirmPayment", new { order.TxnId, PaymentType = 3, PaymentAmount = 115000, PaymentRefNumber = "FT4006", PaymentDate = DateTime.Now });
            Assert.Equal(order.TxnId, (string)confirmed.Data);
            Assert.Equal("00", station.Scalar<string>(station.Agas, "Select PayState from PayLog where TxnId = '" + order.TxnId + "' and PayRefNo = 'FT4006'"));
            Assert.Equal(AgasPump.Preset + ":" + order.TxnId, station.Controller.Pumps[1].Status + ":" + station.Controller.Pumps[1].TxnId);

            // The controller ends the preset at the amount paid: the order is notified of its payment.
            station.Controller.Pumps[1].Status = AgasPump.Ready;
            station.PumpLog(order.TxnId, 1, 115000, 5);
            // The end of the preset notifies order DH4006 through NOTIFY_ORDER_URL, moving its
            // paymentStatus from 0 to 1, and PayLog's LogId is set to the TxnId.
            Assert.True(Station.Eventually(() => (int)Orders.Held["DH4006"]["paymentStatus"] == 1));
            Assert.True(Station.Eventually(() => station.Scalar<string>(station.Agas, "Select LogId from PayLog where TxnId = '" + order.TxnId + "'") == order.TxnId));
        }
        finally
        {
            // EndPreset and removing Quota_1 undo the preset and the hand-written store, so pump 1
            // is free for later tests.
            station.EndPreset(1);
            StationCache.Instance().Remove("Quota_1");
        }
    }

    [Fact]
    public void AFuelOrderPaidByBankQrIsRefundedWhatThePumpDidNotDeliver()
    {
        Container.Configuration["QR_OFF"] = false;
        var pos = station.Connect("POS14");
        station.Send(pos, "CreateQuotaTransaction", 2);
        var pump = station.Controller.Pumps[2];
        try
        {
            Station.NewPresetSecond();
            var order = Data<QrCodeInfo>(station.Send(pos, "CreateNewOrder", new CreateOrderRequest
            {
                OrderType = OrderType.FuelOrder, PaymentType = PaymentType.QrCode,
                PresetRequest = new PresetRequest { PumpId = 2, Amount = 105000, Price = 21000, RealityPrice = 21000 }
            }));
            // MarkPaid then CheckOrder confirm the bank payment, after which the station presets
            // pump 2 under the order's TxnId.
            Bank.MarkPaid(order.TxnId);
            Assert.Equal(Response.Success.Code, station.Send(pos, "CheckOrder", order.TxnId).Code);
            Assert.True(Station.Eventually(() => pump.Status == AgasPump.Preset && pump.TxnId == order.TxnId));

            // The pump delivers 4 litres (84000) of the 105000 paid: the bank refunds 21000.
            pump.Status = AgasPump.Ready;
            station.PumpLog(order.TxnId, 2, 84000, 4);
            // Worked: 105000 paid less 4 litres × 21000 = 84000 delivered leaves 21000, the refund
            // recorded on Bank's order.
            Assert.True(Station.Eventually(() => Bank.Orders[order.TxnId].Refunded == 21000));

            // The controller's log has ended the preset: the client's stop still frees it from the pump.
            Assert.Equal(Response.Success.Code, station.Send(pos, "StopQuotaTransaction", 2).Code);
            // PumpFocus 0 shows that the stop released the client from pump 2.
            Assert.Equal(0, station.Client(pos).PumpFocus);
        }
        finally
        {
            // EndPreset and StopQuotaTransaction run again in finally so pump 2 is released even
            // if the test fails midway.
            station.EndPreset(2);
            station.Send(pos, "StopQuotaTransaction", 2);
        }
    }
}

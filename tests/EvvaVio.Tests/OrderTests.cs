/*
 * The constructor seeds, once per test run, product 9 priced 150000 and document type 42 'ORD'
 * with its two entries. Goods builds a goods order of two units of a given product, paid by order
 * code. Each test sends CreateNewOrder or GetOrderInfo from its own client and checks T2011,
 * PayLog or the response.
 */
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Mediators;
using EvvaVio.Model.Communicate;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// Orders: CreateNewOrder of goods (a VALLENEX "ORD" document, its payment confirmed by order code) and
/// the refusals it rests on, and GetOrderInfo from the order service stand-in (Orders.cs).
/// </summary>
[Collection("station")]
public class OrderTests
{
    private static bool seeded;
    private readonly Station station;

    public OrderTests(Station station)
    {
        this.station = station;
        // A new OrderTests is built for every test; the static flag limits the inserts to the
        // first.
        if (seeded) return;
        seeded = true;
        station.Execute(station.Zaltalio,
            "Insert into MD.P (I, C, N) values (9, 'LUB09', 'Dầu nhớt 4L')",
            "Insert into TPrice (I, T, D, Fin, SrcID, dstID, waterID, I3, I7) values (3301, 'PC1', " + (Station.Now - 3600) + ", 1, -1, 10, 9, 0.1, 150000)",
            "Insert into BOS.TT (I, C, CreditArea) values (42, 'ORD', 5)", "Insert into BOS.TTE (I, C) values (420, '401'), (421, '4011')",
            "Insert into BOS.T2E (T, E, C, Integration, Dir, FinVal) values (42, 420, '1', 3, 1, 1), (42, 421, '2', 1, 1, 1)");
    }

    private static object Goods(long productId) => new
    {
        OrderType = OrderType.GoodsOrder, PaymentType = PaymentType.OrderCode,
        Products = new[] { new { ProductId = productId, ProductCode = "LUB09", ProductName = "Dầu nhớt 4L", Price = 150000, Count = 2 } }
    };

    [Fact]
    public void AGoodsOrderPaidByOrderCodeIsASaleDocumentWhosePaymentIsConfirmed()
    {
        var pos = station.Connect("POS31");
        // The returned TxnId is also the T2011 header's B, on which the query joins the order
        // line.
        var txnId = (string)JObject.FromObject(station.Send(pos, "CreateNewOrder", Goods(9)).Data)["TxnId"];

        // Worked: two at 150000 give the header's DispAmt 300000, and the line (ET 1) keeps the
        // count 2 in I6.
        Assert.Equal("300000|2", station.Scalar<string>(station.Zaltalio, "Select h.DispAmt || '|' || l.I6 From T2011 h Join T2011 l On l.B = h.B And l.ET = 1 Where h.ET = 3 And h.B = " + txnId));
        // The payment is confirmed in Agas asynchronously, so the test polls for PayState 00,
        // CalAmt 300000 and the client's id as terminalid.
        Assert.True(Station.Eventually(() => station.Scalar<string>(station.Agas, "Select PayState || '|' || CalAmt || '|' || terminalid From PayLog Where TxnId = '" + txnId + "'") == "00|300000|POS31"));
    }

    [Fact]
    public void CreateNewOrderIsRefusedWithoutGoodsPresetPriceOrOpenShift()
    {
        var pos = station.Connect("POS32");
        Assert.Equal("Vui lòng chọn mặt hàng để thực hiện giao dịch", station.Send(pos, "CreateNewOrder", new { OrderType = OrderType.GoodsOrder, Products = new object[0] }).Message);
        Assert.Equal("Vui lòng nhập số tiền hoặc lượng để giao dịch", station.Send(pos, "CreateNewOrder", new { OrderType = OrderType.FuelOrder }).Message);
        // Product 99 has no TPrice row, so the order fails with OrderFailed's own code and
        // message.
        var unpriced = station.Send(pos, "CreateNewOrder", Goods(99));
        Assert.Equal(Response.OrderFailed.Code + "|" + Response.OrderFailed.Message, unpriced.Code + "|" + unpriced.Message);

        // Closing shift 7 in the database is followed by UpdateParameter so that the station picks
        // up the change; the finally reopens the shift and sends it again for later tests.
        station.Execute(station.Zaltalio, "Update WShift Set WStatus = 1 Where I = 7");
        WebSocketManager.CreateInstant().Execute<object>(ServerAction.UpdateParameter).Wait();
        try
        {
            var closed = station.Send(pos, "CreateNewOrder", Goods(9));
            Assert.Equal(Response.QuotaInvalid.Code + "|Không có ca nào đang mở", closed.Code + "|" + closed.Message);
        }
        finally
        {
            station.Execute(station.Zaltalio, "Update WShift Set WStatus = 0 Where I = 7");
            WebSocketManager.CreateInstant().Execute<object>(ServerAction.UpdateParameter).Wait();
        }
    }

    [Fact]
    public void GetOrderInfoAnswersTheServicesOrderOrItsMessage()
    {
        // GET_ORDER_URL points at the Server's /order endpoint; a code missing from Orders.Held
        // gives SystemError with a not-found message.
        Container.Configuration["GET_ORDER_URL"] = Server.Start() + "/order";
        Orders.Held["DH3101"] = new JObject { ["orderCode"] = "DH3101", ["amount"] = 230000, ["paymentStatus"] = 0 };

        var order = JObject.FromObject(station.Send(station.Pos1, "GetOrderInfo", "DH3101").Data);
        Assert.Equal("DH3101|230000", order["orderCode"] + "|" + order["amount"]);
        var unknown = station.Send(station.Pos1, "GetOrderInfo", "DH3199");
        Assert.Equal(Response.SystemError.Code + "|Không tìm thấy đơn hàng DH3199", unknown.Code + "|" + unknown.Message);
    }
}

Imports System.Text
Imports Newtonsoft.Json.Linq
Imports BusinessIntegrations
Imports Xunit

' The tests point the services stand-in at their own database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AppBritetorTests
    ''' <summary>
    ''' Appends one order to the Shared ServicesStandIn.Loyalty.AppOrders list. The orderCode is
    ''' always "O-" plus the fuel order id, and the quantity (20.5) and transType (6) are fixed, so
    ''' callers only choose the owner, product, status and station.
    ''' </summary>
    Private Shared Sub AddOrder(britetorId As String, fuelOrderId As String, productCode As String, statusOrder As Integer, shopOrderCode As String)
        ' AppOrders is a Shared list, so the append is done under its lock.
        SyncLock ServicesStandIn.Loyalty.AppOrders
            ServicesStandIn.Loyalty.AppOrders.Add(New JObject From {{"britetorId", britetorId}, {"fuelOrderId", fuelOrderId}, {"orderCode", "O-" & fuelOrderId},
                {"productCode", productCode}, {"statusOrder", statusOrder}, {"shopOrderCode", shopOrderCode}, {"quantityBuy", 20.5}, {"transType", 6}})
        End SyncLock
    End Sub

    <Fact>
    Public Sub GetOrderCreditFindsThePendingOrderForThePosAndProduct()
        Dim RS As ADODB.Recordset = AppDatabase("bi_order")
        ' A fresh ten-character id keeps this test's orders apart from orders that other tests
        ' leave in the same Shared list.
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Of the four orders, only F-OK fits the lookup below. F-92 has another product, F-DONE
        ' has status 1, and F-OTHER belongs to station POS2.
        AddOrder(id, "F-92", "P92", 0, "")
        AddOrder(id, "F-DONE", "P95", 1, "POS1")
        AddOrder(id, "F-OTHER", "P95", 0, "POS2")
        AddOrder(id, "F-OK", "P95", 0, "POS1")
        Dim order As APP_BRITETOR.BritetorOrderFuel = Nothing
        Dim log As New StringBuilder
        ' The id is passed with three leading zeros and the plate with a trailing "B". The test
        ' still expects a match, and it expects the logged request to carry the plate as
        ' "51A12345".
        Assert.Equal("", APP_BRITETOR.GetOrderCredit(RS, "C1", "POS1", "000" & id, "1", "0900000001", "51A12345B", "P95", order, log))
        Assert.Equal("F-OK", order.fuelOrderId)
        ' The order was stored with transType 6, yet the returned order is expected to carry 21.
        Assert.Equal(21, order.transType)
        Assert.Contains("""licensePlate"":""51A12345""", log.ToString())
        ' No order exists for product P91, so the call returns the not-found message instead of an
        ' empty string.
        Assert.Equal("Không tìm thấy đơn hàng nào phù hợp với yêu cầu.", APP_BRITETOR.GetOrderCredit(RS, "C1", "POS1", id, "1", "0900000001", "51A12345", "P91", order, log))
    End Sub

    <Fact>
    Public Sub GetOrderCreditReportsMissingKeysAndRefusedLogins()
        Dim RS As ADODB.Recordset = AppDatabase("bi_order_err")
        Dim order As APP_BRITETOR.BritetorOrderFuel = Nothing
        ' Blanking the BRITETOR_APP_USR parameter must make the call fail, though the test only
        ' requires some non-empty message.
        RS.Open("Update MD.sysparams set sysvalue='' where C='BRITETOR_APP_USR'")
        Assert.NotEqual("", APP_BRITETOR.GetOrderCredit(RS, "C1", "POS1", "1", "1", "", "", "P95", order, New StringBuilder))
        ' Once the private key row is also gone, the expected message is the key check's message,
        ' and order stays Nothing.
        RS.Open("Delete From MD.RPTTEMPS where C='SyncBRITETORAppPrivateKey'")
        Assert.Equal("PublicKey hoặc PrivateKey không hợp lệ.", APP_BRITETOR.GetOrderCredit(RS, "C1", "POS1", "1", "1", "", "", "P95", order, New StringBuilder))
        Assert.Null(order)
    End Sub

    ''' <summary>
    ''' Builds a notification for the given order code with every other field fixed; amount 512,500
    ''' is quantityBuy 20.5 times 25,000.
    ''' </summary>
    Private Shared Function Notify(orderCode As String) As APP_BRITETOR.BritetorOrderFuelNotify
        Return New APP_BRITETOR.BritetorOrderFuelNotify With {.requestId = Guid.NewGuid().ToString(), .requestDate = "15-12-2026 10:00:00", .britetorId = "77",
            .orderCode = orderCode, .storeCode = "POS1", .productCode = "P95", .amount = 512500D, .quantityBuy = 20.5, .paymentType = 21, .pointSave = 512, .txnId = "T1"}
    End Function

    <Fact>
    Public Sub SendOrderFuelNotifyIsAcceptedWithAValidChecksum()
        Dim RS As ADODB.Recordset = AppDatabase("bi_notify")
        Dim id As String = Guid.NewGuid().ToString("N")
        ' The id serves both as the britetor id and as the fuel order id, and AddOrder gives the
        ' order the code "O-" & id, which the notification names.
        AddOrder(id, id, "P95", 0, "POS1")
        Dim code As String = "", msg As String = ""
        ' The call is expected to return True, set code "200", and report the named order as
        ' finished.
        Assert.True(APP_BRITETOR.SendOrderFuelNotify(RS, Notify("O-" & id), code, msg, New StringBuilder))
        Assert.Equal("200", code)
        Assert.Equal("order O-" & id & " finished", msg)
    End Sub

    <Fact>
    Public Sub SendOrderFuelNotifyRefusedGivesCode99()
        ' The public key is not the one of the stand-in's private key, so the checksum is refused.
        Dim RS As ADODB.Recordset = AppDatabase("bi_notify_bad", publicOf:=1)
        Dim code As String = "", msg As String = ""
        ' A refused checksum makes the call return False, with code "99" and the checksum message.
        Assert.False(APP_BRITETOR.SendOrderFuelNotify(RS, Notify("O-x"), code, msg, New StringBuilder))
        Assert.Equal("99", code)
        Assert.Equal("400: checkSum invalid", msg)
    End Sub

    <Fact>
    Public Sub GetChietKhauTakesTheUnitDiscountOfTheMatchingRule()
        ' Each discount test uses its own database, and a Recordset on that connection is all
        ' getChietKhau needs.
        Dim conn As ADODB.Connection = NewDatabase("bi_discount")
        Exec(conn, "Insert into MD.DiscountEvent values(1, 'KM1', N'Giảm giá', 2, 1, 1000, 2000)")
        Exec(conn, "Insert into MD.DiscountEvent values(2, 'KM2', N'Hết hạn', 2, 0, 1000, 2000)")
        ' 2% of the price for 1 to 100 litres paid in cash; 300 a litre for card payments of 1,000,000 or more.
        Exec(conn, "Insert into MD.ProductDiscount values(1, 7, 1, 2, 2, 1, 0, 0, 100, 1)")
        Exec(conn, "Insert into MD.ProductDiscount values(1, 7, 2, 1, 300, 2, 0, 1000000, 99999999, 1)")
        Exec(conn, "Insert into MD.ProductDiscount values(2, 8, 1, 1, 999, 1, 0, 0, 100, 1)")
        Dim RS As New ADODB.Recordset With {.ActiveConnection = conn}
        ' A cash payment ("1") of 20 at 24,990 (499,800) falls in the 1–100 band of the 2% rule.
        ' 2% of 24,990 is 499.8, and the expected discount is 500.
        Assert.Equal(500D, APP_BRITETOR.getChietKhau(RS, 1500, 7, 24990D, 20D, 499800D, "1"))
        ' A quantity of 120 is above the band's top of 100, so no rule applies.
        Assert.Equal(0D, APP_BRITETOR.getChietKhau(RS, 1500, 7, 24990D, 120D, 2998800D, "1"))
        ' A card payment ("2") of 1,249,500 reaches the second rule's floor of 1,000,000, which
        ' gives its flat 300.
        Assert.Equal(300D, APP_BRITETOR.getChietKhau(RS, 1500, 7, 24990D, 50D, 1249500D, "2"))
        ' The same card payment at 499,800 is under that floor.
        Assert.Equal(0D, APP_BRITETOR.getChietKhau(RS, 1500, 7, 24990D, 20D, 499800D, "2"))
        ' Only the first argument differs from the first cash case, and the discount drops to 0.
        Assert.Equal(0D, APP_BRITETOR.getChietKhau(RS, 2500, 7, 24990D, 20D, 499800D, "1"))
        ' Product 8's only rule belongs to event KM2, whose row has 0 where KM1's has 1, so
        ' nothing is discounted.
        Assert.Equal(0D, APP_BRITETOR.getChietKhau(RS, 1500, 8, 24990D, 20D, 499800D, "1"))
        ' "TM" matches the payment type of neither rule.
        Assert.Equal(0D, APP_BRITETOR.getChietKhau(RS, 1500, 7, 24990D, 20D, 499800D, "TM"))
    End Sub
End Class

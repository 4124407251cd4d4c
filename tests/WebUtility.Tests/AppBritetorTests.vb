Imports System.Text
Imports Newtonsoft.Json.Linq
Imports WebUtility
Imports Xunit

<Collection("Services stand-in")>
Public Class AppBritetorTests
    <Fact>
    Public Sub GetOrderCreditFindsThePendingOrderForThePosAndProduct()
        ' publicOf defaults to 0, so the database holds pair A's public key beside pair A's
        ' private key and the checksum matches.
        Dim RS As ADODB.Recordset = AppDatabase("wu_order")
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        ' AppOrders is shared with the server's request handling, so the orders are added under
        ' its lock.
        SyncLock ServicesStandIn.Loyalty.AppOrders
            ' Both orders carry this run's id and product P95; one is tied to shop POS2, the other
            ' to no shop.
            For Each o In {New With {.f = "F-OTHER", .shop = "POS2"}, New With {.f = "F-OK", .shop = ""}}
                ServicesStandIn.Loyalty.AppOrders.Add(New JObject From {{"britetorId", id}, {"fuelOrderId", o.f}, {"productCode", "P95"}, {"statusOrder", 0}, {"shopOrderCode", o.shop}})
            Next
        End SyncLock
        Dim order As APP_BRITETOR.BritetorOrderFuel = Nothing
        ' The id is sent with a leading "0" and still matches. The POS2 order is passed over for
        ' POS1, which leaves F-OK.
        Assert.Equal("", APP_BRITETOR.GetOrderCredit(RS, "C1", "POS1", "0" & id, "1", "0900000001", "51A12345", "P95", order, New StringBuilder))
        Assert.Equal("F-OK", order.fuelOrderId)
        ' No order has product P91.
        Assert.Equal("Không tìm thấy đơn hàng nào phù hợp với yêu cầu.", APP_BRITETOR.GetOrderCredit(RS, "C1", "POS1", id, "1", "0900000001", "51A12345", "P91", order, New StringBuilder))
    End Sub

    Private Shared Function Notify() As APP_BRITETOR.BritetorOrderFuelNotify
        Return New APP_BRITETOR.BritetorOrderFuelNotify With {.requestId = Guid.NewGuid().ToString(), .requestDate = "15-12-2026 10:00:00", .britetorId = "77",
            .orderCode = "O-none", .storeCode = "POS1", .amount = 512500D, .quantityBuy = 20.5, .paymentType = 19, .pointSave = 512, .txnId = "T1"}
    End Function

    <Fact>
    Public Sub SendOrderFuelNotifyIsCheckedAndARefusalGivesCode99()
        Dim code As String = "", msg As String = ""
        ' The checksum passes; the stand-in knows no such order.
        Assert.False(APP_BRITETOR.SendOrderFuelNotify(AppDatabase("wu_notify"), Notify(), code, msg, New StringBuilder))
        Assert.Equal("99", code)
        Assert.Equal("404: order O-none not found", msg)
        ' publicOf 1 stores pair B's public key, which does not match pair A's private key, so the
        ' server answers 400. Both refusals come back as code 99, with the server's status and
        ' text in msg.
        Assert.False(APP_BRITETOR.SendOrderFuelNotify(AppDatabase("wu_notify_bad", publicOf:=1), Notify(), code, msg, New StringBuilder))
        Assert.Equal("99", code)
        Assert.Equal("400: checkSum invalid", msg)
    End Sub

    <Fact>
    Public Sub SendPaymentNotifyIsAcceptedWithAValidChecksumOnly()
        Dim p As New APP_BRITETOR.PaymentNotify With {.RequestId = Guid.NewGuid().ToString(), .RequestDate = "15-12-2026 10:00:00", .OrgCode = "C1",
            .Content = "Thanh toán 512.500đ", .CustomerType = 1, .BritetorIds = New List(Of String) From {"77", "78"}}
        Dim code As String = "", msg As String = ""
        Assert.True(APP_BRITETOR.SendPaymentNotify(AppDatabase("wu_pay"), p, code, msg, New StringBuilder))
        Assert.Equal("200", code)
        ' Both ids in BritetorIds are counted.
        Assert.Equal("sent to 2 customer(s)", msg)
        Assert.False(APP_BRITETOR.SendPaymentNotify(AppDatabase("wu_pay_bad", publicOf:=1), p, code, msg, New StringBuilder))
        ' Only the code is checked for the mismatched key pair.
        Assert.Equal("400", code)
    End Sub
End Class

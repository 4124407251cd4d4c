Imports DeviceStandIn
Imports Xunit

Public Class Sock1Tests
    ''' <summary>
    ''' The helper builds a device that expects the key "KEY", with one tank and one pump, and
    ''' starts it. It writes the connect string back through ByRef as host, the value Start returns,
    ''' and key, each separated by ",;".
    ''' </summary>
    Private Shared Function StartDevice(ByRef connectStr As String) As Device
        Dim d As New Device("KEY")
        ' These tank figures feed the tank assertions. 10000 minus the 1000 dispensed gives VLtt
        ' 9000, and adding water 100 gives TotalVolume 9100. Hc is 9100 / 20000 × 2000 = 910, and
        ' Hn is 100 / 20000 × 2000 = 10.
        d.Tanks("1") = New Tank With {.Product = "Xăng RON 95", .Vmax = 20000, .Height = 2000, .Volume = 10000, .Water = 100, .Temp = 25}
        ' The price 23000 is overwritten to 24500 by the price command. The totalizer 5000 grows
        ' by each dispensed volume.
        d.Pumps("1") = New Pump With {.Tank = "1", .Price = 23000, .Totalizer = 5000}
        connectStr = "127.0.0.1,;" & d.Start() & ",;KEY"
        Return d
    End Function

    <Fact>
    Public Sub TimeSynchIsAcknowledgedWithTheDeviceClock()
        Dim conn As String = Nothing, msgTDH As String = "", msgZALTALIO As String = ""
        Dim d = StartDevice(conn)
        ' The two ByRef strings capture the raw exchange: msgZALTALIO gets the request frame and
        ' msgTDH gets the reply. False selects the non-Unicode mode.
        Dim r = sock1.TDHExecute(conn, "17", "", 1, 5, 15, msgTDH, msgZALTALIO, False)
        Assert.False(sock1.IsTDHError(r), r)
        ' A successful reply is the device clock in dd/MM/yyyy HH:mm:ss with invariant culture. It
        ' must be within two seconds of the local time.
        Dim clock = DateTime.ParseExact(r, "dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Assert.InRange((DateTime.Now - clock).TotalSeconds, -2, 2)
        ' Request fields are separated by "^^", and the frame ends with Chr(4).
        Assert.Equal("S1^^17^^^^0^^" & Chr(4), msgZALTALIO)
        Assert.StartsWith("117^^", msgTDH)
        d.Stop()
    End Sub

    <Fact>
    Public Sub RefusedKeyClosedPortAndBadConnectStringAreErrors()
        Dim conn As String = Nothing
        Dim d = StartDevice(conn)
        ' With the wrong key the device refuses the connection. ExtractErrMsg gives the code (-3)
        ' with the device's info 210 appended.
        Dim r = sock1.TDHExecute(conn.Replace("KEY", "WRONG"), "17", "", 1, 5)
        Assert.True(sock1.IsTDHError(r))
        Assert.Equal("(-3) Sai thông tin xác thực kết nối TĐH (socket level). 210", sock1.ExtractErrMsg(r))
        d.Stop()

        ' The same connect string after Stop finds a closed port and gives code (-2).
        r = sock1.TDHExecute(conn, "17", "", 1, 5)
        Assert.True(sock1.IsTDHError(r))
        Assert.StartsWith("(-2) Không kết nối được với máy tính TĐH (socket level). ", sock1.ExtractErrMsg(r))

        ' A connect string with no key segment fails as (-1) before any connection. The whole
        ' "@ERROR" text comes back as the result.
        r = sock1.TDHExecute("127.0.0.1,;1", "17", "", 1, 5)
        Assert.Equal("@ERROR(-1) Sai hoặc chưa có cấu hình tham số kết nối TĐH. ", r)
    End Sub

    <Fact>
    Public Sub DeviceErrorRepliesAreDescribed()
        Dim conn As String = Nothing
        Dim d = StartDevice(conn)
        ' 31 on an unknown pump: error 231 carrying 417
        Assert.Equal("@ERROR(417) Không đọc được số liệu cột bơm. ", sock1.TDHExecute(conn, sock1.CMD_APGIA_COTBOM, "9|24000", 1, 5))
        ' time synch answers its error as 217
        Assert.Equal("@ERROR(443) Giá trị không hợp lệ. ", sock1.TDHExecute(conn, sock1.CMD_TIME_SYNCH, "not a time", 1, 5))
        ' a reply code sock1 does not know keeps the device's code as info
        Assert.Equal("@ERROR() Error code TĐH chưa có chú giải. 481", sock1.TDHExecute(conn, "99", "", 1, 5))
        d.Stop()
    End Sub

    <Fact>
    Public Sub PumpRecordsFollowPriceAndSales()
        Dim conn As String = Nothing
        Dim d = StartDevice(conn)
        ' A successful price change echoes the pump and the new price in the same "pump|price"
        ' form.
        Assert.Equal("1|24500", sock1.TDHExecute(conn, sock1.CMD_APGIA_COTBOM, "1|24500", 1, 5))
        d.Dispense("1", 10.5)

        Dim scada = sock1.ParseScadaPumpStr(sock1.TDHExecute(conn, sock1.CMD_PUMP_SCADA, "1", 1, 5))
        Assert.Equal(sock1.CMD_PUMP_STATUS_OK, scada.PumpStatus)
        Assert.Equal(24500.0, scada.Price)
        Assert.Equal(10.5, scada.Volume)
        ' The amount is price times volume: 24500 × 10.5 = 257250.
        Assert.Equal(257250.0, scada.Amount)
        ' TotalLog is the starting totalizer plus the sale: 5000 + 10.5 = 5010.5.
        Assert.Equal(5010.5, scada.TotalLog)

        Dim rec = sock1.ParsePumpRecord(sock1.TDHExecute(conn, sock1.CMD_PUMP_CLOSE, "1", 1, 5))
        Assert.Equal("1", rec.PumpID)
        Assert.Equal(sock1.CMD_PUMP_STATUS_OK, rec.DataStatus)
        ' The close record reports the totalizer as text, in the same 5010.5 figure.
        Assert.Equal("5010.5", rec.DataValue)
        d.Stop()
    End Sub

    <Fact>
    Public Sub TankRecordsInUnicodeMode()
        Dim conn As String = Nothing, msgTDH As String = "", msgZALTALIO As String = ""
        Dim d = StartDevice(conn)
        d.Dispense("1", 1000)

        ' True selects Unicode mode. The raw reply must keep the product name's Vietnamese letters
        ' intact.
        Dim rec = sock1.ParseTankRecord(sock1.TDHExecute(conn, sock1.CMD_TANK_CLOSE, "1", 1, 5, 15, msgTDH, msgZALTALIO, True))
        Assert.Contains("|Xăng RON 95|", msgTDH)
        Assert.Equal("25", rec.temperature)
        Assert.Equal("9000", rec.VLtt)
        Assert.Equal("8914.5", rec.VL15)
        Assert.Equal("910", rec.Hc)
        Assert.Equal("10", rec.Hn)

        Dim scada = sock1.ParseScadaTankStr(sock1.TDHExecute(conn, sock1.CMD_TANK_SCADA, "1", 1, 5, 15, msgTDH, msgZALTALIO, True))
        Assert.Equal(25.0, scada.TempAvg)
        ' TotalVolume is the 9000 of product plus the 100 of water. Vmax and AlarmCode are
        ' returned unchanged from the tank setup.
        Assert.Equal(9100.0, scada.TotalVolume)
        Assert.Equal(100.0, scada.WaterVolume)
        Assert.Equal(8914.5, scada.ProductVolume15)
        Assert.Equal(910.0, scada.TotalLevel)
        Assert.Equal(20000.0, scada.Vmax)
        Assert.Equal(0.0, scada.AlarmCode)
        d.Stop()
    End Sub
End Class

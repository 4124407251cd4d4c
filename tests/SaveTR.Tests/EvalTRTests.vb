Imports System.Web
Imports DeviceStandIn
Imports Xunit

''' <summary>
''' Every test opens its own page through OpenSalePage, which starts a new request and session and a
''' database on a new schema, so rows and form values never pass from one test to another. Within a
''' test, SetForm changes the current request's form in place while the recordset keeps its rows, so
''' the same check can be replayed with new input.
''' </summary>
Public Class EvalTRTests
    ''' <summary>
    ''' Ay reads the date day first, so this is 1 March 2011 at 10:00. That is after shift 3 opens
    ''' at 06:00 in SalePage and after shift 2 closes, which the shift-boundary test relies on.
    ''' </summary>
    Private Shared ReadOnly SaleDate As Long = Ay("1/3/2011 10:00")

    Private Shared Function Water(RS As ADODB.Recordset, type As String, batch As String, Optional waterID As String = "100",
                                  Optional WShift As String = "", Optional calledBy As Short = 2, Optional inventoryCheck As Boolean = False) As String
        ' Table T2011, line number 1, the product name "Xăng" and SaleDate are fixed here, so the
        ' expected messages below get "Xăng" and the line number from these arguments and not from
        ' the rows. Only type, batch, product, shift, caller and the stock flag vary between
        ' calls.
        Return EvalTR.WaterEval(RS, -1, 1, "T2011", type, "1", "Xăng", 1, waterID, inventoryCheck, 1, SaleDate, WShift, batch, 1, calledBy, 0)
    End Function

    <Fact>
    Public Sub WaterEvalRefusesALineOfABillThatHasChildTransactions()
        ' Row 2, of type CM1, has RefI 1 and so points at row 1, the only row with B 5. Row 3,
        ' with B 7, is pointed at by nothing.
        Dim RS = OpenSalePage({},
            "Insert into T2011 (I, B, T, ET, waterID) values (1, 5, '401', 1, 100)",
            "Insert into T2011 (I, B, T, ET, waterID, RefI) values (2, 6, 'CM1', 1, 100, 1)",
            "Insert into T2011 (I, B, T, ET, waterID) values (3, 7, '401', 1, 100)")
        ' Batch "5" matches row 1, which has a child row, so code 605 comes back; batch "7" has no
        ' child and passes.
        Assert.Equal("605^Xăng (line number : 1);", Water(RS, "401", "5"))
        Assert.Equal("", Water(RS, "401", "7"))
        ' The same batch passes under type CONT, so the refusal depends on the type as well as on
        ' the child row.
        Assert.Equal("", Water(RS, "CONT", "5"))
    End Sub

    <Fact>
    Public Sub WaterEvalChecksTheSalePriceAgainstThePriceList()
        ' i1_8__1 names price-list row 50 and i1_7__1 is the sale price; row 50 is for product 100
        ' with the prices 23000, 22000 and 24000.
        Dim RS = OpenSalePage({"elmCode1", "1", "i1_8__1", "50", "i1_7__1", "23500"},
            "Insert into TPrice (I, waterID, I7, I8, I9) values (50, 100, 23000, 22000, 24000)")
        ' 23500 falls between 22000 and 24000, so the default product 100 passes.
        Assert.Equal("", Water(RS, "401", "", calledBy:=1))
        ' Price-list row 50 belongs to product 100, so the same line for product 101 is refused
        ' with code 401.
        Assert.Equal("401^at line number: 1);", Water(RS, "401", "", "101", calledBy:=1))
        SetForm("i1_7__1", "21000")
        ' 21000 is below all three list prices. SetForm changed only the price, so the price-list
        ' row is still 50.
        Assert.StartsWith("SALE_PRICE_MIN^at line number: 1. 21000<", Water(RS, "401", "", calledBy:=1))
        SetForm("i1_7__1", "24500")
        ' 24500 is above all three list prices.
        Assert.StartsWith("SALE_PRICE_MAX^at line number: 1. 24500>", Water(RS, "401", "", calledBy:=1))
        SetForm("i1_8__1", "51")
        ' Row 51 does not exist. The result is SALE_PRICE_NA alone, so without a list row the
        ' 24500 left from above is not compared with any price.
        Assert.Equal("SALE_PRICE_NA^at line number: 1.;", Water(RS, "401", "", calledBy:=1))
    End Sub

    <Fact>
    Public Sub WaterEvalOnAShiftTakesOnlyGoodsOfTheShiftsPumpsOrLines()
        ' Shift 3 has two rows: row 10 names pump 20, whose tank 30 has P 100, and row 11 names
        ' product 300 directly.
        Dim RS = OpenSalePage({},
            "Insert into T2011 (I, T, ET, WShift, waterID) values (10, 'WS1', 1, 3, 20)",
            "Insert into T2011 (I, T, ET, WShift, waterID) values (11, 'WS1', 2, 3, 300)",
            "Insert into Pump (I, C, Tank) values (20, 'P1', 30)",
            "Insert into Tank (I, P) values (30, 100)")
        ' Product 100 is reached through pump 20 and tank 30. The positional arguments are batch
        ' "", product, shift "3" and calledBy 1.
        Assert.Equal("", Water(RS, "412", "", "100", "3", 1))
        Assert.Equal("", Water(RS, "412", "", "300", "3", 1))
        ' Product 200 appears neither on a row of shift 3 nor on its pump's tank, so code 6021
        ' follows.
        Assert.Equal("6021^Xăng (line number: 1);", Water(RS, "412", "", "200", "3", 1))
        ' Product 100 is allowed on shift 3, but shift 4 has no rows, so it is refused there.
        Assert.Equal("6021^Xăng (line number: 1);", Water(RS, "412", "", "100", "4", 1))
    End Sub

    <Fact>
    Public Sub WaterEvalRefusesTakingMoreThanTheStockUnlessTheUserMayGoNegative()
        ' Both stock rows are for station 1 and product 100 with 50 in I6. The first is dated 1
        ' February, before the sale; the second is dated 2 March, after it.
        Dim RS = OpenSalePage({"i1_6__1", "60"},
            "Insert into T2011 (I, dstId, waterID, D, Dir, I6, InvLevel) values (1, 1, 100, " & Ay("1/2/2011 08:00") & ", -1, '50', 3)",
            "Insert into T2011 (I, dstId, waterID, D, Dir, I6, InvLevel) values (2, 1, 100, " & Ay("2/3/2011 08:00") & ", -1, '50', 3)")
        ' The message quotes a stock of 50, so only the row dated before SaleDate counts, and 60
        ' exceeds it.
        Assert.StartsWith("SI_NEG^Xăng (line: 1, tồn kho: 50", Water(RS, "412", "", inventoryCheck:=True))
        SetForm("i1_6__1", "40")
        ' 40 is within the stock of 50.
        Assert.Equal("", Water(RS, "412", "", inventoryCheck:=True))
        SetForm("i1_6__1", "60")
        ' With role N in the session the same 60 passes.
        HttpContext.Current.Session("U_ROLES") = ";N;"
        Assert.Equal("", Water(RS, "412", "", inventoryCheck:=True))
    End Sub

    <Fact>
    Public Sub ElmAmtEvalChecksTheGridTotals()
        ' For CM1 the second array's index 1 is set against index 2. 1000 against 1001 passes,
        ' while 1000 against 1005 gives 701 quoting 1000 − 1005 = −5. The lower-case "cm1" below
        ' gives the same result, so the type is matched regardless of case.
        Assert.Equal("", EvalTR.ElmAmtEval("CM1", New Double() {0, 0, 0}, New Double() {0, 1000, 1001}, 2))
        Assert.Equal("701^(Chênh lệch=-5);", EvalTR.ElmAmtEval("cm1", New Double() {0, 0, 0}, New Double() {0, 1000, 1005}, 2))
        ' For BK3 and BK9 the messages quote 1000, which is the second array's 1100 less the 100
        ' in the first array. BK3's 1000 in the first array does not exceed it; BK9's 1001 does
        ' and gives 702.
        Assert.Equal("", EvalTR.ElmAmtEval("BK3", New Double() {0, 1000, 100}, New Double() {0, 0, 1100}, 2))
        Assert.Equal("702^(Bảng kê chi phí lớn hơn hóa đơn. Tiền hóa đơn=1000);", EvalTR.ElmAmtEval("BK9", New Double() {0, 1001, 100}, New Double() {0, 0, 1100}, 2))
        ' With three lines and type 411, the second array holds 100, 150 and 50, and code 702.1
        ' quotes 50, its last value.
        Assert.Equal("702.1^(Tiền chiết khấu đang bị lớn hơn tiền hàng. Tiền chiết khấu=50);", EvalTR.ElmAmtEval("411", New Double() {0, 0, 0, 0}, New Double() {0, 100, 150, 50}, 3))
        ' For CBK the first array's 1200 exceeds the second array's 1000, which gives 703 quoting
        ' 1000.
        Assert.Equal("703^(Bảng kê chi phí lớn hơn hóa đơn. Tiền hóa đơn=1000);", EvalTR.ElmAmtEval("CBK", New Double() {0, 0, 1200}, New Double() {0, 1000, 0}, 2))
        ' Type 401 passes although the two arrays differ.
        Assert.Equal("", EvalTR.ElmAmtEval("401", New Double() {0, 5, 0}, New Double() {0, 0, 9}, 2))
    End Sub

    ' A sale of a pump product on shift 3 of station 1; the device's address in TDHSETTINGS.
    Private Shared Function SalePage(deviceConnect As String, ParamArray form() As String) As ADODB.Recordset
        ' The default form items come first, so a pair in form that repeats a name is set later
        ' and wins. Shift 3 opens at 06:00 on 1 March and is still open; shift 2 runs from 18:00
        ' on 28 February to 06:00 on 1 March. The TDHSETTINGS value is stored compressed by
        ' AyCompress.
        Return OpenSalePage({"elmCode1", "1", "waterMaxLines1", "2", "i1_0__1", "P95 - Xăng RON 95"}.Concat(form).ToArray(),
            "Insert into WShift (I, POS, WDate, CloseDate) values (3, 1, " & Ay("1/3/2011 06:00") & ", NULL)",
            "Insert into WShift (I, POS, WDate, CloseDate) values (2, 1, " & Ay("28/2/2011 18:00") & ", " & Ay("1/3/2011 06:00") & ")",
            "Insert into BOS.TT (I, C) values (401, '401')",
            "Insert into BOS.TTE (I, C, N) values (1, '1', N'Hàng hóa')",
            "Insert into BOS.T2E (T, E, InvLevel, N) values (401, 1, 3, N'Bán hàng')",
            "Insert into v_Pa (I, C, Dispenser) values (100, 'P95', 1)",
            "Insert into sysparams (C, sysvalue, paramClass) values ('TDHSETTINGS', '" & BosBase.BUtils.AyCompress(deviceConnect) & "', '0')")
    End Function

    Private Shared Function BeforeUpdate(RS As ADODB.Recordset, WShift As String, TrDate As Long, ByRef followup As String,
                                         Optional ByRef creditarea As String = "", Optional amount As Double = 0) As String
        ' followup is cleared before each call so the assertions see only this call's statements.
        ' amount goes into index 1 of both amount arrays, beside product "100".
        followup = ""
        Return EvalTR.BeforeUpdateEval(RS, "T2011", "401", WShift, False, 0L, followup, New Double() {0, amount}, New Double() {0, amount},
                                       New String() {"", "100"}, creditarea, TrDate, 0L, "")
    End Function

    <Fact>
    Public Sub BeforeUpdateEvalPassesASaleOnTheOpenShiftWithTheDeviceOnline()
        ' The address joins the loopback host, the value device.Start() returns and the same key
        ' "KEY" with ",;".
        Dim device As New Device("KEY")
        Dim RS = SalePage("127.0.0.1,;" & device.Start() & ",;KEY", "Remarks1", "Bơm ngoài giờ")
        Try
            Dim followup As String = Nothing
            ' Shift 3 is open, SaleDate falls after its opening, the device is running and a
            ' remark is given, so the sale passes.
            Assert.Equal("", BeforeUpdate(RS, "3", SaleDate, followup))
            ' U4 = 0 is queued for element 1 of the batch while the device is reachable; compare
            ' −1 once the device is stopped in the test below.
            Assert.Equal("Update T2011 Set U4 = 0 Where B=[=BATCH] And E=1 Œ¿", followup)
        Finally
            ' Stopping the device in Finally keeps it from outliving a failed assertion.
            device.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalKeepsTheSaleInsideItsShift()
        Dim RS = SalePage("")
        Dim followup As String = Nothing
        ' 05:59 is one minute before shift 3 opened.
        Assert.Equal("@;Ngày chứng từ không được nhỏ hơn ngày mở ca (1/3/2011 6:00)", BeforeUpdate(RS, "3", Ay("1/3/2011 05:59"), followup))
        ' Shift 2 closed at 06:00, before SaleDate at 10:00.
        Assert.Equal("@;Ngày chứng từ không được lớn hơn ngày đóng ca (1/3/2011 6:00)", BeforeUpdate(RS, "2", SaleDate, followup))
        ' 05:00 lies inside shift 2, which runs from 18:00 the day before to 06:00.
        Assert.Equal("", BeforeUpdate(RS, "2", Ay("1/3/2011 05:00"), followup))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalWantsARemarkWhenTheDeviceIsOnlineAndMarksSalesWhenItIsNot()
        Dim device As New Device("KEY")
        ' The remark is a single space, given while the device is running.
        Dim RS = SalePage("127.0.0.1,;" & device.Start() & ",;KEY", "Remarks1", " ")
        Dim followup As String = Nothing
        ' The blank remark counts as none, so the sale is refused and nothing is queued in
        ' followup.
        Assert.Equal("@;AGAS_DISCONNECT_REMARKS<br>[Bán hàng] --> Trường ghi chú: Cần nhập lý do không gắn log bơm!", BeforeUpdate(RS, "3", SaleDate, followup))
        Assert.Equal("", followup)
        device.Stop()
        ' With the device stopped, the same blank remark passes and U4 = −1 marks the batch
        ' instead.
        Assert.Equal("", BeforeUpdate(RS, "3", SaleDate, followup))
        Assert.Equal("Update T2011 Set U4 = -1 Where B=[=BATCH] And E=1 Œ¿", followup)
    End Sub

    ' KM01 for customer KH01 with a local limit of 1,000,000 at station 1 and a debt of 600,000 on account 131.
    <Fact>
    Public Sub BeforeUpdateEvalRefusesAKM01OverTheLocalLimitAndPassesOneWithinIt()
        ' Customer 7 (KH01) has a limit of 1,000,000 at station 1 for 2011 and a debt of 600,000
        ' on account 131.
        Dim RS = OpenSalePage({"elmCode1", "1", "src1", "KH01 - Công ty A", "SrcClass1", "131"},
            "Insert into Cust2POS (Cust, POS, Role, CLimit, CLimitGrace, CPeriodGrace, Stopper, RiskCategory, DateFrom, DateTo) values (7, 1, 2, 1000000, 0, 30, '1', 1, " & Ay("1/1/2011 00:00") & ", " & Ay("31/12/2011 00:00") & ")",
            "Insert into v_Customer (I, C) values (7, 'KH01')",
            "Insert into GL2011 (B, Sub, Acct, DstID, Fin, CnoDr, CnoCr) values (1, 7, '131', 1, 1, 600000, 0)")
        Dim followup As String = ""
        ' 600,000 + 300,000 = 900,000 stays within the limit, so the sale passes.
        Assert.Equal("", EvalTR.BeforeUpdateEval(RS, "T2011", "KM01", "", False, 0L, followup, New Double() {0, 300000}, New Double() {0, 300000},
                                                 New String() {"", "100"}, "", SaleDate, 0L, ""))
        ' 600,000 + 400,001 = 1,000,001 exceeds the limit by one. The message formats the limit,
        ' the debt and the amount through FMN.
        Assert.Equal("@;Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=" & BOSG.mdef.FMN(1000000) & ", công nợ=" & BOSG.mdef.FMN(600000) & "/ giao dịch = " & BOSG.mdef.FMN(400001) & ")",
                     EvalTR.BeforeUpdateEval(RS, "T2011", "KM01", "", False, 0L, followup, New Double() {0, 400001}, New Double() {0, 400001},
                                             New String() {"", "100"}, "", SaleDate, 0L, ""))
    End Sub

    <Fact>
    Public Sub DeleteEvalReopensTheShiftAndRefusesBillsWithChildTransactions()
        ' Rows 1 and 2, of type 491 on shift 3, have B 5 and B 6; row 3 points at row 2 through
        ' RefI.
        Dim RS = OpenSalePage({"elmCode1", "1"},
            "Insert into T2011 (I, B, T, ET, E, WShift, waterID) values (1, 5, '491', 1, '1', 3, 100)",
            "Insert into T2011 (I, B, T, ET, E, WShift, waterID) values (2, 6, '491', 1, '1', 3, 100)",
            "Insert into T2011 (I, B, T, ET, waterID, RefI) values (3, 9, 'CM1', 1, 100, 2)")
        Dim followup As String = ""
        ' Batch 5 has no child row, so the delete passes and queues the reopening of shift 3.
        Assert.Equal("", EvalTR.DeleteEval(RS, "T2011", "491", "3", "5", followup))
        Assert.Equal("Update WShift Set WStatus=0 Where I='3'Œ¿", followup)
        ' followup is not cleared here. The refusal quotes type 491 and line number 0.
        Assert.Equal("605^491 (line number : 0);", EvalTR.DeleteEval(RS, "T2011", "491", "3", "6", followup))
        ' No row has B 8, so code 490 quotes the batch.
        Assert.Equal("490^8;", EvalTR.DeleteEval(RS, "T2011", "491", "3", "8", followup))
        ' A closing with pump sales on a stock-level element reopens the shift and drops its sale log.
        Insert(RS, "Insert into BOS.TT (I, C) values (491, '491')", "Insert into BOS.TTE (I, C) values (1, '1')", "Insert into BOS.T2E (T, E, InvLevel) values (491, 1, 3)",
            "Insert into T2011 (I, B, T, ET, E, WShift, waterID, U4) values (4, 10, '491', 1, '1', 3, 100, 1)", "Insert into SaleLog (ZaltalioRefId, CC, Pos) values ('10', 'CC1', 1)")
        followup = ""
        ' T2E now gives element 1 of type 491 stock level 3, and row 4 carries U4 1. Deleting
        ' batch 10 therefore queues both the shift reopen and the removal of the SaleLog row whose
        ' ZaltalioRefId is 10.
        Assert.Equal("", EvalTR.DeleteEval(RS, "T2011", "491", "3", "10", followup))
        Assert.Equal("Update WShift Set WStatus=0 Where I='3'Œ¿Delete From SaleLog Where ZaltalioRefId = 10 And CC = 'CC1' And Pos = 1Œ¿", followup)
    End Sub

    <Fact>
    Public Sub DeleteEvalOfASaleWithAPumpLogDeletesTheLog()
        Dim RS = OpenSalePage({"elmCode1", "1"},
            "Insert into BOS.TT (I, C) values (401, '401')",
            "Insert into BOS.TTE (I, C) values (1, '1')",
            "Insert into BOS.T2E (T, E, InvLevel) values (401, 1, 3)",
            "Insert into T2011 (I, B, T, ET, E, WShift, waterID, U4) values (1, 5, '401', 1, '1', 3, 100, 1)")
        Dim followup As String = ""
        ' Element 1 of type 401 is at stock level 3 and the row has U4 1, so a SaleLog row is
        ' needed; with none, the delete is refused.
        Assert.Equal("SALELOG_NOT_EXIST^Không tìm thấy log trong bảng chung (SaleLog);", EvalTR.DeleteEval(RS, "T2011", "401", "3", "5", followup))
        RS.Open("Insert into SaleLog (ZaltalioRefId, CC, Pos) values ('5', 'CC1', 1)")
        Assert.Equal("", EvalTR.DeleteEval(RS, "T2011", "401", "3", "5", followup))
        ' Only the SaleLog delete is queued. The refused call added nothing, and this 401 delete
        ' does not reopen the shift as the 491 one did.
        Assert.Equal("Delete From SaleLog Where ZaltalioRefId = 5 And CC = 'CC1' And Pos = 1Œ¿", followup)
    End Sub

    <Fact>
    Public Sub DeleteEvalRefusesASaleAlreadyInvoiced()
        Dim RS = OpenSalePage({},
            "Insert into T2011 (I, B, T, ET, waterID) values (1, 5, '412', 1, 100)",
            "Insert into IVXLinks (TRXI, IVB) values (1, 77)")
        ' IVXLinks ties row 1, of batch 5, to IVB 77, so the delete is refused with a message
        ' quoting 77. The followup argument is a literal because it is not read.
        Assert.Equal("IVX_LOCKED^(IVX #77) Không cho phép xóa;", EvalTR.DeleteEval(RS, "T2011", "412", "", "5", ""))
    End Sub
End Class

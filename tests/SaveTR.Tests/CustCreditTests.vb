Imports System.Web
Imports Newtonsoft.Json.Linq
Imports ServicesStandIn
Imports Xunit

Public Class CustCreditTests
    Private Shared ReadOnly SaleDate As Long = Ay("1/3/2011 10:00")

    ' Customer KH01 (PLXID PLX7) has contract 9 at station 1 (CH01) in credit area 2 (account 131):
    ' limit 1,000,000, 30 days' grace, stopper as given; it owes the given balance.
    Private Shared Function CreditRows(stopper As String, balance As Integer) As String()
        ' The GL row posts the balance as a debit (CnoDr) to account 131 of customer 7 at station
        ' 1. Among the tests below, stopper "1" refuses over the limit and "3" refuses overdue
        ' debt.
        Return {
            "Insert into MD.sysparams (C, sysvalue) values ('ESC_PortalUsr', 'esc')",
            "Insert into MD.sysparams (C, sysvalue) values ('ESC_PortalPwd', 'pw')",
            "Insert into POS (I, C, K1) values (1, 'CH01', 'K1')",
            "Insert into v_Customer (I, C, PLXID) values (7, 'KH01', 'PLX7')",
            "Insert into Customer (I, C, PLXID) values (7, 'KH01', 'PLX7')",
            "Insert into MD.CreditArea (I, CAcct, AreaScope) values (2, '131', 1)",
            "Insert into v_Cust2POS (I, Cust, POS, Role, CreditI, CLimit, CLimitGrace, CPeriodGrace, Stopper, DLevel, RiskCategory, DateFrom, DateTo) values (9, 7, 1, 2, 3, 1000000, 0, 30, '" & stopper & "', 0, 1, " & Ay("1/1/2011 00:00") & ", " & Ay("31/12/2011 00:00") & ")",
            "Insert into GL2011 (B, Sub, Acct, DstID, Fin, CnoDr, CnoCr) values (1, 7, '131', 1, 1, " & balance & ", 0)"}
    End Function

    ''' <summary>The credit service's call: its JSON request in, the JSON answer out.</summary>
    Private Shared Function Service(company As String, subTotal As String, Optional pwd As String = "pw", Optional pos As String = "CH01", Optional plxid As String = "PLX7") As JObject
        ' Every value, including the SaleDate number, is sent as a JSON string. Only SubTotal
        ' varies between the checks below.
        Dim request As String = "{""authUsr"":""esc"",""AuthPwd"":""" & pwd & """,""PLXID"":""" & plxid & """,""CompanyCode"":""" & company & """,""POSCode"":""" & pos &
            """,""TRXDate"":""" & SaleDate & """,""CreditArea"":""2"",""TRXLines"":[{""ProductCode"":""P95"",""Qty"":""10"",""Price"":""30000"",""SubTotal"":""" & subTotal & """}]}"
        Dim credit As New clsCustCredit(request)
        Dim answer As String = "", code As Integer, msg As String = ""
        ' mCreditCheck fills answer, and the object is closed before the answer is parsed.
        credit.mCreditCheck(answer, code, msg)
        credit.Close()
        Return JObject.Parse(answer)
    End Function

    Private Shared Function NewCompany(ParamArray rows() As String) As String
        ' Each test gets its own company schema, so rows inserted by one test never reach another
        ' test's check.
        SaleRequest()
        Dim company As String = NewSchema("savetr_")
        Dim conn As ADODB.Connection = Nothing
        ' OpenDBUSR returns the connection to that schema through conn.
        BOSG.mdef.OpenDBUSR(conn, company)
        Insert(New ADODB.Recordset With {.ActiveConnection = conn}, rows)
        conn.Close()
        Return company
    End Function

    <Fact>
    Public Sub ServiceModePassesWithinTheLimitAndRefusesOverIt()
        Dim company As String = NewCompany(CreditRows("1", 600000))
        ' The owed 600,000 plus the sale of 300,000 makes 900,000, which is within the limit of
        ' 1,000,000. The answer names contract 9 and credit area 2.
        Dim ok As JObject = Service(company, "300000")
        Assert.Equal("0", CStr(ok("ResponseStatus")))
        Assert.Equal("9", CStr(ok("ContractI")))
        Assert.Equal("2", CStr(ok("CreditArea")))
        ' 600,000 + 400,001 = 1,000,001, which is one over the limit, so status -21 is expected.
        Dim over As JObject = Service(company, "400001")
        Assert.Equal("-21", CStr(over("ResponseStatus")))
        Assert.StartsWith("Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=", CStr(over("StatusDescription")))
    End Sub

    <Fact>
    Public Sub ServiceModeRefusesAnOverdueDebtButNotAPaidOne()
        ' The balance is 0, so only the overdue rule (stopper "3") can refuse. HD050 (100,000) and
        ' HD051 (200,000) are both past due, with the 30 days' grace, by SaleDate. Row 52 settles
        ' HD051 in full.
        Dim company As String = NewCompany(CreditRows("3", 0).Concat({
            "Insert into T2011 (I, T, D, N, SrcID, InvLevel, dstId, SrcClass, I9, I10, DispAmt) values (50, '401', " & Ay("1/1/2011 08:00") & ", 'HD050', 7, 3, 1, '131', '2', '" & Ay("15/1/2011 00:00") & "', 100000)",
            "Insert into T2011 (I, T, D, N, SrcID, InvLevel, dstId, SrcClass, I9, I10, DispAmt) values (51, '401', " & Ay("1/1/2011 09:00") & ", 'HD051', 7, 3, 1, '131', '2', '" & Ay("15/1/2011 00:00") & "', 200000)",
            "Insert into T2011 (I, T, E, RefI, DispAmt) values (52, 'CM1', '4', 51, 200000)"}).ToArray())
        Dim overdue As JObject = Service(company, "1000")
        Assert.Equal("-22", CStr(overdue("ResponseStatus")))
        ' Only HD050 is named, because HD051 has been paid.
        Assert.EndsWith(", số HD050)", CStr(overdue("StatusDescription")))

        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDBUSR(conn, company)
        ' A second settlement covers HD050's 100,000, after which no debt is overdue and the same
        ' call passes.
        Insert(New ADODB.Recordset With {.ActiveConnection = conn}, "Insert into T2011 (I, T, E, RefI, DispAmt) values (53, 'CM1', '4', 50, 100000)")
        conn.Close()
        Assert.Equal("0", CStr(Service(company, "1000")("ResponseStatus")))
    End Sub

    <Fact>
    Public Sub ServiceModeRefusesWrongAccountsStationsAndCustomersWithoutContract()
        Dim company As String = NewCompany(CreditRows("1", 0))
        ' A wrong password gives -1, an unknown station code gives -2, and a PLXID with no
        ' customer gives -13.
        Assert.Equal("-1", CStr(Service(company, "1000", pwd:="wrong")("ResponseStatus")))
        Assert.Equal("-2", CStr(Service(company, "1000", pos:="CH99")("ResponseStatus")))
        Assert.Equal("-13", CStr(Service(company, "1000", plxid:="PLX8")("ResponseStatus")))
    End Sub

    ' The contract at level 1 (checked through ESC), limits 1,000,000 and 50 units, quantity limits of P95 (I 100, group 5 "G1")
    ' as the extra row gives; the debt is sale HD050 (45 units, 600,000, due 15/2/2011), posted to the ESC stand-in by PutESC.
    Private Shared Function EscContract(stopper As String, ParamArray extra() As String) As String
        ' The service must be running before its URL is stored in ESC_URL.
        Dim url As String = Server.Start()
        Dim company As String = NewCompany(CreditRows(stopper, 0).Concat({
            "Update v_Cust2POS Set DLevel=1, QtyLimit=50",
            "Insert into MD.sysparams (C, sysvalue) values ('ESC_URL', '" & url & "/esc')",
            "Insert into MD.sysparams (C, sysvalue) values ('ESC_BTIMEOUT', '5000')",
            "Insert into v_Pa (I, Grp1, C) values (100, 5, 'P95')",
            "Insert into MD.PGrp1 (I, C, N) values (5, 'G1', 'Xăng')",
            "Insert into T2011 (I, B, ET, T, TT, D, N, SrcID, waterID, I6, I9, I10, dstId, Amt, DispAmt) values (50, 1, 1, '401', 401, " & Ay("1/1/2011 08:00") &
                ", 'HD050', 7, 100, '45', '2', '" & Ay("15/2/2011 00:00") & "', 1, 600000, 600000)"}).Concat(extra.Where(Function(x) x <> "")).ToArray())
        ' The service is pointed at the company's own database so that it reads the rows inserted
        ' above.
        Server.Database = "Provider=SQLOledb;Server=127.0.0.1;Database=" & company
        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDBUSR(conn, company)
        Dim isError As Boolean, code As String = "", msg As String = ""
        ' Posting batch 1 sends sale HD050 (B=1) to the service. An empty result is required
        ' before any contract check runs.
        Assert.Equal("", EvalTR.PutESC(New ADODB.Recordset With {.ActiveConnection = conn}, "1", company, isError, code, msg, False, "401", 1))
        conn.Close()
        Return company
    End Function

    <Fact>
    Public Sub ContractModePassesASaleWithinTheContractsLimitsThroughEsc()
        ' With stopper "3", the 600,000 owed plus 300,000 stays under 1,000,000, and the sale
        ' passes.
        Dim ok As JObject = Service(EscContract("3"), "300000")
        Assert.Equal("0", CStr(ok("ResponseStatus")))
        Assert.Equal("9", CStr(ok("ContractI")))
    End Sub

    ''' <summary>
    ''' The stopper picks which limit refuses the sale. "1" checks money (600,000 + 400,001 &gt;
    ''' 1,000,000), "2" checks days once the grace is 0, and "20" checks quantity: 45 + 10 = 55 is
    ''' above 50. The extra rows set item and group limits through FK 3, the contract's CreditI.
    ''' </summary>
    <Theory>
    <InlineData("1", "", "400001", "-21", "Khách vượt hạn mức công nợ theo hợp đồng (hạn mức tiền=")>
    <InlineData("2", "Update v_Cust2POS Set CPeriodGrace=0", "1000", "-22", "Khách vượt số ngày nợ (due-date + grace) theo hợp đồng (Ctừ HD050 [1/1/2011 8:00] quá dudedate 15/2/2011 0:00, số tiền: 600000)")>
    <InlineData("20", "", "1000", "-23", "Khách vượt hạn mức lượng tổng các mặt hàng theo hợp đồng (hạn mức lượng=")>
    <InlineData("20", "Insert into v_Cust2POS_Items (FK, P, QtyLimit) values (3, 100, 50)", "1000", "-24", "Khách vượt hạn mức lượng mã hhóa P95 theo hợp đồng (hạn mức lượng=")>
    <InlineData("20", "Insert into v_Cust2POS_PGrps (FK, GRP, QtyLimit) values (3, 5, 50)", "1000", "-24", "Khách vượt hạn mức lượng nhóm hhóa G1 (hạn mức lượng=")>
    Public Sub ContractModeRefusesASaleOverTheContractsLimits(stopper As String, extra As String, subTotal As String, status As String, message As String)
        ' A blank extra row is dropped by EscContract, so only real rows are inserted.
        Dim over As JObject = Service(EscContract(stopper, extra), subTotal)
        Assert.Equal(status, CStr(over("ResponseStatus")))
        Assert.StartsWith(message, CStr(over("StatusDescription")))
    End Sub

    <Fact>
    Public Sub InSessionModeChecksTheSaleThroughBeforeUpdateEval()
        ' The form holds one sale line of P95 for customer KH01, with a quantity of 10.
        Dim RS = OpenSalePage({"elmCode1", "1", "src1", "KH01 - Công ty A", "waterMaxLines1", "2", "i1_0__1", "P95 - Xăng RON 95", "i1_6__1", "10"},
                          CreditRows("1", 600000))
        Dim area As String = "2"
        Dim followup As String = ""
        ' Element 1 of each array carries the amount. 600,000 owed plus 300,000 passes, and the
        ' credit area comes back through area.
        Assert.Equal("", EvalTR.BeforeUpdateEval(RS, "T2011", "401", "", False, 0L, followup, New Double() {0, 300000}, New Double() {0, 300000},
                                                 New String() {"", "100"}, area, SaleDate, 0L, ""))
        Assert.Equal("2", area)
        ' With 400,001 the total goes one over the limit, and the refusal starts with "@;".
        Assert.StartsWith("@;Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=",
                          EvalTR.BeforeUpdateEval(RS, "T2011", "401", "", False, 0L, followup, New Double() {0, 400001}, New Double() {0, 400001},
                                                  New String() {"", "100"}, area, SaleDate, 0L, ""))
    End Sub
End Class

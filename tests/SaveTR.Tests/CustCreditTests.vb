Imports System.Web
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class CustCreditTests
    Private Shared ReadOnly SaleDate As Long = Ay("1/3/2011 10:00")

    ' Customer KH01 (PLXID PLX7) has contract 9 at station 1 (CH01) in credit area 2 (account 131):
    ' limit 1,000,000, 30 days' grace, stopper as given; it owes the given balance.
    Private Shared Function CreditRows(stopper As String, balance As Integer) As String()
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
        Dim request As String = "{""authUsr"":""esc"",""AuthPwd"":""" & pwd & """,""PLXID"":""" & plxid & """,""CompanyCode"":""" & company & """,""POSCode"":""" & pos &
            """,""TRXDate"":""" & SaleDate & """,""CreditArea"":""2"",""TRXLines"":[{""ProductCode"":""P95"",""Qty"":""10"",""Price"":""30000"",""SubTotal"":""" & subTotal & """}]}"
        Dim credit As New clsCustCredit(request)
        Dim answer As String = "", code As Integer, msg As String = ""
        credit.mCreditCheck(answer, code, msg)
        credit.Close()
        Return JObject.Parse(answer)
    End Function

    Private Shared Function NewCompany(ParamArray rows() As String) As String
        SaleRequest()
        Dim company As String = NewSchema("savetr_")
        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDBUSR(conn, company)
        Insert(New ADODB.Recordset With {.ActiveConnection = conn}, rows)
        conn.Close()
        Return company
    End Function

    <Fact>
    Public Sub ServiceModePassesWithinTheLimitAndRefusesOverIt()
        Dim company As String = NewCompany(CreditRows("1", 600000))
        Dim ok As JObject = Service(company, "300000")
        Assert.Equal("0", CStr(ok("ResponseStatus")))
        Assert.Equal("9", CStr(ok("ContractI")))
        Assert.Equal("2", CStr(ok("CreditArea")))
        Dim over As JObject = Service(company, "400001")
        Assert.Equal("-21", CStr(over("ResponseStatus")))
        Assert.StartsWith("Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=", CStr(over("StatusDescription")))
    End Sub

    <Fact>
    Public Sub ServiceModeRefusesAnOverdueDebtButNotAPaidOne()
        Dim company As String = NewCompany(CreditRows("3", 0).Concat({
            "Insert into T2011 (I, T, D, N, SrcID, InvLevel, dstId, SrcClass, I9, I10, DispAmt) values (50, '401', " & Ay("1/1/2011 08:00") & ", 'HD050', 7, 3, 1, '131', '2', '" & Ay("15/1/2011 00:00") & "', 100000)",
            "Insert into T2011 (I, T, D, N, SrcID, InvLevel, dstId, SrcClass, I9, I10, DispAmt) values (51, '401', " & Ay("1/1/2011 09:00") & ", 'HD051', 7, 3, 1, '131', '2', '" & Ay("15/1/2011 00:00") & "', 200000)",
            "Insert into T2011 (I, T, E, RefI, DispAmt) values (52, 'CM1', '4', 51, 200000)"}).ToArray())
        Dim overdue As JObject = Service(company, "1000")
        Assert.Equal("-22", CStr(overdue("ResponseStatus")))
        Assert.EndsWith(", số HD050)", CStr(overdue("StatusDescription")))

        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDBUSR(conn, company)
        Insert(New ADODB.Recordset With {.ActiveConnection = conn}, "Insert into T2011 (I, T, E, RefI, DispAmt) values (53, 'CM1', '4', 50, 100000)")
        conn.Close()
        Assert.Equal("0", CStr(Service(company, "1000")("ResponseStatus")))
    End Sub

    <Fact>
    Public Sub ServiceModeRefusesWrongAccountsStationsAndCustomersWithoutContract()
        Dim company As String = NewCompany(CreditRows("1", 0))
        Assert.Equal("-1", CStr(Service(company, "1000", pwd:="wrong")("ResponseStatus")))
        Assert.Equal("-2", CStr(Service(company, "1000", pos:="CH99")("ResponseStatus")))
        Assert.Equal("-13", CStr(Service(company, "1000", plxid:="PLX8")("ResponseStatus")))
    End Sub

    <Fact>
    Public Sub InSessionModeChecksTheSaleThroughBeforeUpdateEval()
        Dim RS = OpenSalePage({"elmCode1", "1", "src1", "KH01 - Công ty A", "waterMaxLines1", "2", "i1_0__1", "P95 - Xăng RON 95", "i1_6__1", "10"},
                          CreditRows("1", 600000))
        Dim area As String = "2"
        Dim followup As String = ""
        Assert.Equal("", EvalTR.BeforeUpdateEval(RS, "T2011", "401", "", False, 0L, followup, New Double() {0, 300000}, New Double() {0, 300000},
                                                 New String() {"", "100"}, area, SaleDate, 0L, ""))
        Assert.Equal("2", area)
        Assert.StartsWith("@;Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=",
                          EvalTR.BeforeUpdateEval(RS, "T2011", "401", "", False, 0L, followup, New Double() {0, 400001}, New Double() {0, 400001},
                                                  New String() {"", "100"}, area, SaleDate, 0L, ""))
    End Sub
End Class

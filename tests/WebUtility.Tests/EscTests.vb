Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq
Imports Xunit

' The services stand-in has one database setting for the process, so the classes using it run one at a time.
<CollectionDefinition("Services stand-in")>
Public Class ServicesStandInCollection
End Class

''' <summary>
''' Each test gets a new instance and a new database. Every code the server is given carries N, so
''' one test's users, quotas, purchases and transactions never collide with another's.
''' </summary>
<Collection("Services stand-in")>
Public Class EscTests
    Private Shared Seq As Integer
    ''' <summary>
    ''' xUnit builds one instance per test, and Interlocked gives each instance a distinct N even
    ''' when instances are built on several threads.
    ''' </summary>
    Private ReadOnly N As Integer = Threading.Interlocked.Increment(Seq)
    Private ReadOnly RS As New ADODB.Recordset
    Private ReadOnly Url, PosC, Plxid As String
    Private ReadOnly Contract, Batch As Long
    Private Const D As Long = 1734863400

    Public Sub New()
        Dim conn As New ADODB.Connection
        ' The database name ends in a new GUID, so log-table queries see only this test's rows.
        conn.Open("Provider=SQLOledb;Server=localhost;Database=esc_" & Guid.NewGuid().ToString("N"))
        RS.ActiveConnection = conn
        ' The database is set before Start so the server reads this test's database.
        ServicesStandIn.Server.Database = conn.ConnectionString
        Url = ServicesStandIn.Server.Start()
        ' Codes unique in the process, as the stand-in keeps its state across tests.
        PosC = "P" & N : Plxid = "B" & N : Contract = 9000 + N : Batch = 5000 + N
        SetParam("ESC_URL", Url & "/esc") : SetParam("ESC_URL_CUSTARCHECK", Url & "/esc/custarcheck")
        ' E608 is listed in ESC_GL_TCODES, which the GL-style test relies on.
        SetParam("ESC_BTIMEOUT", "5000") : SetParam("ESC_AR_CLEAR_MODE", "1") : SetParam("ESC_GL_TCODES", "E608,E502")
        SetParam("ESC_AUTH_USR", "esc" & N) : SetParam("ESC_AUTH_PWD", "pw")
        SetParam("PORTAL_URL_AUTH", Url & "/portal/auth") : SetParam("PORTAL_USR", "portal" & N) : SetParam("PORTAL_PWD", "pw")
        SetParam("PORTAL_TIMEOUT", "5000") : SetParam("PORTAL_URL_CHECKQUOTA", Url & "/portal/quota/check")
        ' The delete URL takes the batch through its {0} placeholder.
        SetParam("PORTAL_URL_PUTDATA", Url & "/portal/data") : SetParam("PORTAL_URL_DELETEDATA", Url & "/portal/data?refId={0}")
        SetParam("PORTAL_URL_UPDATEVOUCHER", Url & "/portal/voucher") : SetParam("PORTAL_URL_CHECKPIN", Url & "/portal/pin")
        ' Station 7 gets the code PosC, and AddLine gives every line dstId 7.
        Exec("Insert into POS(I, C, K1) values(7, '" & PosC & "', 'K1-secret')")
        ' Credit area 5 is on account 131 and area 6 on account 331; CheckCredit uses area 5
        ' unless told otherwise.
        Exec("Insert into MD.CreditArea(I, CAcct, AreaScope) values(5, '131', 1)")
        Exec("Insert into MD.CreditArea(I, CAcct, AreaScope) values(6, '331', 0)")
        Exec("Insert into v_Customer(I, PLXID) values(50, '" & Plxid & "')")
        ' The contract row links customer 50 to station 7 with CreditI 77. Its I, 9000 + N, comes
        ' back as the order id.
        Exec("Insert into v_Cust2POS(I, Cust, POS, Role, CreditI, AR_ClearMode, DateFrom, DateTo) values(" & Contract & ", 50, 7, 5, 77, 0, " & D - 86400 & ", " & D - 3600 & ")")
        ' These passwords match the ESC_AUTH_PWD and PORTAL_PWD parameters, so changing PORTAL_PWD
        ' later makes the login fail.
        ServicesStandIn.Esc.Users("esc" & N) = "pw"
        ServicesStandIn.Portal.Users("portal" & N) = "pw"
    End Sub

    Private Sub Exec(sql As String)
        RS.Open(sql)
    End Sub

    Private Sub SetParam(c As String, v As String)
        ' Deleting first lets a later SetParam replace a value, as the password and URL changes in
        ' the tests below do.
        Exec("Delete From MD.sysparams Where C='" & c & "'")
        Exec("Insert into MD.sysparams(C, sysvalue) values('" & c & "', '" & v & "')")
    End Sub

    Private Function Scalar(sql As String) As Object
        RS.Open(sql)
        ' RS is shared by every helper, so it is closed before returning to let the next Open
        ' reuse it. When there is no row the result is Nothing.
        Scalar = If(RS.EOF, Nothing, RS.Fields(0).Value)
        RS.Close()
    End Function

    ''' <summary>The first row's fields joined by "|".</summary>
    Private Function Row(sql As String) As String
        ' Only the first row is read, so the queries below rely on each log table holding one row.
        RS.Open(sql)
        Dim values As New List(Of String)
        For i = 0 To RS.Fields.Count - 1
            values.Add(CStr(RS.Fields(i).Value))
        Next
        RS.Close()
        Return String.Join("|", values)
    End Function

    Private Sub AddLine(i As Integer, dir As Integer, src As Long, water As Long, amt As Long, Optional t As String = "E421", Optional srcClass As String = "131", Optional waterClass As String = "331", Optional et As Integer = 1)
        ' Every line goes into the same Batch on station 7. I1 is "x" followed by the line number,
        ' and Amt and DispAmt both take amt.
        Exec(String.Format("Insert into T2011(I, B, ET, Dir, TT, T, D, N, SysD, SysV, RefI, SrcClass, WaterClass, SrcID, waterID, dstId, I1, Amt, DispAmt) " &
                           "values({0}, {1}, {2}, {3}, 2011, '{4}', {5}, 'HD{0}', {5}, 1, 0, '{6}', '{7}', {8}, {9}, 7, 'x{0}', {10}, {10})",
                           i, Batch, et, dir, t, D, srcClass, waterClass, src, water, amt))
    End Sub

    Private Function PutESC(isEdit As Boolean, Optional tType As String = "E421") As String
        Dim err As Boolean, code As String = "", msg As String = ""
        ' Sends the whole Batch for station "7" and company "C01". err, code and msg are dropped,
        ' and only the returned text is checked.
        Return ESC.PutESC(RS, "7", "C01", err, code, msg, isEdit, tType, Batch, False)
    End Function

    Private Function Sent() As ServicesStandIn.EscTransaction
        Dim tr As ServicesStandIn.EscTransaction = Nothing
        ' The server files each transaction under company, station code and batch joined by "|".
        ' Nothing means no transaction arrived.
        ServicesStandIn.Esc.Transactions.TryGetValue("C01|" & PosC & "|" & Batch, tr)
        Return tr
    End Function

    ''' <summary>Runs the statement that a failed send queued in SQLLog, as the sync would.</summary>
    Private Sub ReplayQueued(tb As String)
        ' A failed send leaves its insert in SQLLog with I = -2 and TB naming the target table;
        ' running it puts the log row where Row and Scalar can read it.
        Dim sql As String = Scalar("Select SQL From SQLLog Where I=-2 And TB='" & tb & "'")
        Exec(sql)
    End Sub

    <Fact>
    Public Sub PutESCSendsTheBatchCreditLinesAfterTheHandshake()
        AddLine(1, 1, 50, 60, 200000)
        AddLine(2, 1, 50, 60, 100000)
        ' The third line has ET 0 and is left out: two lines are sent, and the amount is 200,000 +
        ' 100,000 = 300,000.
        AddLine(3, 1, 50, 60, 999, et:=0)

        Assert.Equal("", PutESC(False))

        Dim tr = Sent()
        Assert.Equal("I", tr.OpType)
        Assert.Equal(CStr(Contract), tr.OrderI)
        Assert.Equal("77", tr.CreditI)
        Assert.Equal(2, tr.Lines.Count)
        ' The first line reads as its number, source 50, then 5 and 0, product 60, I1 "x1", and
        ' 200000 twice for Amt and DispAmt.
        Assert.Equal("1;50;5;0;60;x1;;;;;;;;;;200000;200000", String.Join(";", tr.Lines(0)))
        Assert.Equal(300000D, tr.Amount)
    End Sub

    <Fact>
    Public Sub RefusedSendIsQueuedAsESCSynchLogAndAnEditReplacesTheBatch()
        AddLine(1, 1, 50, 60, 200000)
        Assert.Equal("", PutESC(False))

        ' A second insert of the same batch is refused by the server with 403.
        Dim result = PutESC(False)

        Assert.Equal("Không kết nối được với trung tâm dữ liệu! /code = 403. ErrMsg=Giao dịch đã có: " & Batch, result)
        ReplayQueued("ESC")
        ' The replayed row records the company, the station code, OPName T, OPType I, the batch
        ' and code 403.
        Assert.Equal("C01|" & PosC & "|T|I|" & Batch & "|403", Row("Select CompanyId, POSID, OPName, OPType, Tbatch, ErrCode From ESCSynchLog"))

        ' After every line's amount changes, the edit is sent as an update and replaces the batch.
        Exec("Update T2011 Set Amt=50000")
        Assert.Equal("", PutESC(True))
        Assert.Equal("U", Sent().OpType)
        Assert.Equal(50000D, Sent().Amount)
    End Sub

    <Fact>
    Public Sub CustomerWithoutContractStopsTheSendWithCode101()
        ' Source 51 has no contract, unlike customer 50.
        AddLine(1, 1, 51, 60, 200000)

        Dim result = PutESC(False)

        Assert.StartsWith("Không kết nối được với trung tâm dữ liệu! /code = 101.", result)
        ' Nothing reached the server, yet a log row with 101 is still queued.
        Assert.Null(Sent())
        ReplayQueued("ESC")
        Assert.Equal("101", Scalar("Select ErrCode From ESCSynchLog"))
    End Sub

    <Fact>
    Public Sub GLStyleTakesTheCustomerFromTheDirectionSideAndNeedsNoContract()
        ' All three lines are of type E608. The first has Dir −1 and source class 131; the other
        ' two have Dir 1, with 131 on the product side for the second and on the source side for
        ' the third.
        AddLine(1, -1, 51, 60, 100, "E608")
        AddLine(2, 1, 52, 61, 200, "E608", "999", "131")
        AddLine(3, 1, 53, 62, 300, "E608", "131", "999")

        Assert.Equal("", PutESC(False, "E608"))

        Dim tr = Sent()
        Assert.Null(tr.OrderI)
        ' The first line sends its source 51 and the second its product 61, each the side picked
        ' by Dir that is on class 131. The third line's Dir side is class 999, so it is left out,
        ' and no contract is looked up.
        Assert.Equal({"1;51;5;0;", "2;61;5;0;"}, tr.Lines.ConvertAll(Function(l) String.Join(";", l, 0, 5)).ToArray())
    End Sub

    ''' <summary>
    ''' One P95 product of qty at 20,000 goes both to the Portal list and to the ESC lines, dated D,
    ''' under area 5 unless another area is given.
    ''' </summary>
    Private Function CheckCredit(qty As Decimal, ByRef dic As Dictionary(Of String, ESC.PProduct), ByRef contractNo As String, Optional area As String = "5", Optional checkPortal As Boolean = True) As String
        Dim qhm As ESC.QHM = Nothing, log As String = "", trDate As Long = D
        dic = New Dictionary(Of String, ESC.PProduct)
        contractNo = ""
        Dim portal As New List(Of ESC.PProduct) From {New ESC.PProduct("P95", qty, 20000D, qty * 20000D)}
        Dim lines As New List(Of ESC.EProduct) From {New ESC.EProduct("P95", qty.ToString(), "20000", (qty * 20000D).ToString())}
        Return ESC.CheckCreditNew(RS, area, trDate, dic, qhm, contractNo, log, "C01", PosC, "29A12345", "", portal, lines, Plxid, checkPortal, False)
    End Function

    <Fact>
    Public Sub CheckCreditNewRunsThePortalQuotaCheckAndTheEscCreditCheck()
        ' The Portal quota is 100, and the ESC limit for this test's contract is 1,000,000.
        ServicesStandIn.Portal.Quotas(Plxid & "|P95") = New ServicesStandIn.PortalQuota With {.QuotaId = 31, .Total = 100}
        ServicesStandIn.Esc.CreditLimits(CStr(Contract)) = 1000000
        Dim dic As Dictionary(Of String, ESC.PProduct) = Nothing, contractNo As String = ""

        ' 10 is within the quota of 100, and 10 × 20,000 = 200,000 is within the limit.
        Assert.Equal("", CheckCredit(10, dic, contractNo))

        ' The Portal answer is copied into dic: quota id 31 with the full 100 remaining.
        Assert.True(dic("P95").quotaCheck)
        Assert.Equal(31L, dic("P95").quotaId)
        Assert.Equal(100D, dic("P95").totalRemain)
        Assert.Equal(CStr(Contract), contractNo)
    End Sub

    <Fact>
    Public Sub CheckCreditNewStopsAtTheFirstRefusal()
        ServicesStandIn.Portal.Quotas(Plxid & "|P95") = New ServicesStandIn.PortalQuota With {.QuotaId = 31, .Total = 100}
        ServicesStandIn.Esc.CreditLimits(CStr(Contract)) = 1000000
        Dim dic As Dictionary(Of String, ESC.PProduct) = Nothing, contractNo As String = ""

        ' Over the Portal quota: ESC is not asked, so no contract comes back.
        Assert.Equal("@;Mặt hàng P95 -  không đủ hạn mức Portal!", CheckCredit(101, dic, contractNo))
        Assert.Equal("", contractNo)
        ' Within the quota but over the credit limit.
        Assert.Equal("@;ErrCode=4. ErrMsg=Vượt hạn mức công nợ", CheckCredit(60, dic, contractNo))
        ' Without the Portal check only ESC decides.
        Assert.Equal("", CheckCredit(40, dic, contractNo, checkPortal:=False))
        ' Without the Portal check, dic stays empty.
        Assert.Empty(dic)
        ' A credit area the customer's contract does not have.
        Assert.Equal("@;ErrCode=2. ErrMsg=Khách không có hợp đồng hiệu lực", CheckCredit(1, dic, contractNo, "6"))
        ' No credit area: no checks at all.
        Assert.Equal("", CheckCredit(1000, dic, contractNo, ""))
    End Sub

    <Fact>
    Public Sub PortalTokenIsGivenOnlyForTheRightPassword()
        Dim timeout As Integer, isErr As Boolean, msg As String = "", log As String = ""
        ' The token comes back, and timeout is read from PORTAL_TIMEOUT.
        Assert.NotEqual("", ESC.GetTokenPortal(RS, timeout, isErr, msg, log, False))
        Assert.False(isErr)
        Assert.Equal(5000, timeout)

        SetParam("PORTAL_PWD", "wrong")
        Assert.Equal("", ESC.GetTokenPortal(RS, timeout, isErr, msg, log, False))
        Assert.True(isErr)
        Assert.StartsWith("@;ErrCode=01-001-01.", msg)
        ' The wrong password is not written to the log.
        Assert.DoesNotContain("wrong", log)
    End Sub

    Private Sub PutPortal(qty As Decimal, ByRef isErr As Boolean, ByRef resCode As String)
        Dim msg As String = "", log As String = "", trDate As Long = D
        ' P95 with its name, qty at 20,000, and quota id 31 given twice.
        Dim prd As New List(Of ESC.PProduct) From {New ESC.PProduct("P95", "Xăng RON95", qty, 20000D, qty * 20000D, 31, 31)}
        isErr = False
        ' The transaction id 880000 + N is unique per test; the contract and the HD1 reference are
        ' sent with it.
        ESC.PutPortalWithAuthen(RS, isErr, resCode, msg, CStr(Contract), "HD1", Batch, New Numerics.BigInteger(880000 + N), False, trDate, prd, log, Plxid, "C01", PosC, "Cửa hàng 7", "u1", "29A12345", "", False)
    End Sub

    <Fact>
    Public Sub PutPortalStoresThePurchaseWhichThenCountsAgainstTheQuota()
        ServicesStandIn.Portal.Quotas(Plxid & "|P95") = New ServicesStandIn.PortalQuota With {.QuotaId = 31, .Total = 15}
        Dim isErr As Boolean, resCode As String = ""

        PutPortal(10, isErr, resCode)

        Assert.False(isErr)
        ' 02-003-00 is the code an accepted put returns.
        Assert.Equal("02-003-00", resCode)
        ' Purchases are filed by batch, and the put carries the transaction id and op I.
        Dim put = ServicesStandIn.Portal.Purchases(Batch)
        Assert.Equal(CStr(880000 + N), CStr(put("txnid")))
        Assert.Equal("I", CStr(put("op")))
        Dim dic As Dictionary(Of String, ESC.PProduct) = Nothing, contractNo As String = ""
        ' The stored 10 leaves 15 − 10 = 5, so another 10 is refused.
        Assert.StartsWith("@;Mặt hàng P95", CheckCredit(10, dic, contractNo))
        Assert.Equal(5D, dic("P95").totalRemain)
    End Sub

    <Fact>
    Public Sub RefusedPortalPutIsQueuedAsPORTALSynchLog()
        ServicesStandIn.Portal.Quotas(Plxid & "|P95") = New ServicesStandIn.PortalQuota With {.QuotaId = 31, .Total = 15}
        Dim isErr As Boolean, resCode As String = ""
        PutPortal(10, isErr, resCode)

        ' The same batch put a second time is refused with 02-003-01.
        PutPortal(10, isErr, resCode)

        Assert.True(isErr)
        Assert.Equal("02-003-01", resCode)
        ReplayQueued("PORTAL")
        ' The queued row holds OPName PURCHASE, the batch and the refusal code.
        Assert.Equal("PURCHASE|" & Batch & "|02-003-01", Row("Select OPName, Tbatch, ErrCode From PORTALSynchLog"))
        ' ErrMsg keeps the request body, which holds the refNo HD1.
        Assert.Contains("""refNo"": ""HD1""", Row("Select ErrMsg From PORTALSynchLog"))
    End Sub

    <Fact>
    Public Sub VoucherStatusIsUpdatedOnceAndARefusalIsQueued()
        Dim voucher As Long = 7000 + N
        ' The voucher starts in state DADANGKY.
        ServicesStandIn.Portal.Vouchers(voucher) = ESC.VOUCHERSTATUS.DADANGKY
        Dim isErr As Boolean, resCode As String = "", msg As String = "", log As String = ""

        ' Moves the voucher to DASUDUNG; 42 is the transaction id passed as a BigInteger.
        ESC.UpdatePortalVoucherWithAuthen(RS, isErr, resCode, msg, ESC.VOUCHERSTATUS.DASUDUNG, CStr(voucher), 12.5D, New Numerics.BigInteger(42), log, "C01", PosC, "7", Plxid, "29A12345", False)
        Assert.False(isErr)
        Assert.Equal(ESC.VOUCHERSTATUS.DASUDUNG, CType(ServicesStandIn.Portal.Vouchers(voucher), ESC.VOUCHERSTATUS))

        ' The voucher is already DASUDUNG, so setting it again is refused.
        ESC.UpdatePortalVoucherWithAuthen(RS, isErr, resCode, msg, ESC.VOUCHERSTATUS.DASUDUNG, CStr(voucher), 12.5D, New Numerics.BigInteger(42), log, "C01", PosC, "7", Plxid, "29A12345", False)
        Assert.True(isErr)
        Assert.Equal("02-006-02", resCode)
        ReplayQueued("PORTAL")
        ' The queued row names VOUCHER and takes the transaction id 42 as Tbatch.
        Assert.Equal("VOUCHER|42", Row("Select OPName, Tbatch From PORTALSynchLog"))
    End Sub

    <Fact>
    Public Sub DeleteDataPortalRemovesThePutBatch()
        ServicesStandIn.Portal.Quotas(Plxid & "|P95") = New ServicesStandIn.PortalQuota With {.QuotaId = 31, .Total = 15}
        Dim isErr As Boolean, resCode As String = "", msg As String = "", log As String = "", timeout As Integer
        PutPortal(10, isErr, resCode)
        ' A token of the test's own is fetched and passed to the delete.
        Dim token = ESC.GetTokenPortal(RS, timeout, isErr, msg, log, False)

        ' The batch put above is removed from Purchases.
        ESC.DeleteDataPortal(RS, token, timeout, isErr, msg, Batch, False)
        Assert.False(isErr)
        Assert.False(ServicesStandIn.Portal.Purchases.ContainsKey(Batch))

        ' Nothing is left to delete, so the call fails with 02-004-01.
        ESC.DeleteDataPortal(RS, token, timeout, isErr, msg, Batch, False)
        Assert.True(isErr)
        Assert.StartsWith("@;ErrCode=02-004-01.", msg)
    End Sub

    Private Function VerifyPIN(id As String, pin As String) As String
        Dim resCode As String = "", resMsg As String = "", log As String = ""
        ' The request carries only britetorId and pin, and only resCode is returned.
        ESC.VerifyPIN(RS, New JObject From {{"britetorId", id}, {"pin", pin}}, resCode, resMsg, log)
        Return resCode
    End Function

    <Fact>
    Public Sub VerifyPINMapsThePortalCodes()
        ServicesStandIn.Portal.Pins(Plxid) = "1234"

        ' The right PIN gives 00 and an unknown id gives 23.
        Assert.Equal("00", VerifyPIN(Plxid, "1234"))
        Assert.Equal("23", VerifyPIN("nobody", "1234"))
        ' A wrong PIN gives 03 each of three times.
        Assert.Equal("03", VerifyPIN(Plxid, "0000"))
        Assert.Equal("03", VerifyPIN(Plxid, "0000"))
        Assert.Equal("03", VerifyPIN(Plxid, "0000"))
        ' After three wrong PINs, the right one gets 22.
        Assert.Equal("22", VerifyPIN(Plxid, "1234"))
        ' A refused login stops before the PIN is sent.
        SetParam("PORTAL_PWD", "wrong")
        ' The login fails, so the code is 05 although the PIN is right.
        Assert.Equal("05", VerifyPIN(Plxid, "1234"))
        ' No answer at all.
        SetParam("PORTAL_URL_CHECKPIN", "http://127.0.0.1:1/portal/pin")
        Assert.Equal("05", VerifyPIN(Plxid, "1234"))
    End Sub
End Class

Imports System.Text
Imports Xunit

''' <summary>
''' Tests the PLXID calls against the HTTP service named by parameters stored in a new plxid
''' database, with their results recorded in the Paylog table of a second, agas database. The
''' constructor links the two databases: it stores the service URLs and login in plxid, and a
''' TDHDBCONNECT sysparam there names the agas database. Each test seeds Paylog with AddPaylog and
''' adds the member to ServicesStandIn.Loyalty or leaves it out. It then calls a PLXID method
''' through RS and compares the rows that Paylog returns.
''' </summary>
Public Class PlxidTests
    Private ReadOnly RS As ADODB.Recordset
    Private ReadOnly Agas As ADODB.Connection = NewDatabase("agas")
    ''' <summary>
    ''' A new id for each test instance, "M" plus 8 hex digits, so members left in the shared
    ''' Loyalty table by one test can't affect another.
    ''' </summary>
    Private ReadOnly Member As String = "M" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        Dim conn As ADODB.Connection = NewDatabase("plxid")
        ' The three URLs lie under BaseUrl, so every PLXID call in these tests reaches the test's
        ' HTTP service.
        SetParams(conn, "KTM_PLXID_URL_GET_TOKEN", BaseUrl & "/plxid/token", "KTM_BRITETOR_URL_INITPAYMENT", BaseUrl & "/plxid/payment",
                  "KTM_BRITETOR_URL_TRANS_RECORD", BaseUrl & "/plxid/trans", "KTM_BRITETOR_TIMEOUT", "5000")
        SetRptTemp(conn, "KTM_PLXID_TOKEN", "{""username"":""pos01"",""password"":""secret""}")
        ' The database name is the text after the last "=", so "...;Database=agas_1f" gives
        ' "agas_1f"; the connection string must end with it.
        Dim db As String = Agas.ConnectionString.Split("="c).Last()
        ' The compressed, ",;"-separated provider, server, database, user and password let the
        ' PLXID calls update Paylog in the agas database, which the row checks below rely on.
        Exec(conn, "Insert into sysparams (C, sysvalue, paramClass) values('TDHDBCONNECT', '" & BosBase.BUtils.AyCompress("SQLOledb,;localhost,;" & db & ",;sa,;pw") & "', 0)")
        RS = New ADODB.Recordset With {.ActiveConnection = conn}
    End Sub

    Private Sub AddPaylog(txnId As String, t As String, amount As Integer)
        Exec(Agas, "Insert into Paylog (POSId, TxnId, T, TrType, PayAmt, PayQty, PayPrice) values('POS1', '" & txnId & "', '" & t & "', '411', " & amount & ", 1, " & amount & ")")
    End Sub

    ''' <summary>The txn's rows as "T TrType PayAmt PayState SendBritetorStatus SendBritetorMsg".</summary>
    Private Function Paylog(txnId As String) As String()
        Dim rows As New List(Of String)
        Dim r As New ADODB.Recordset With {.ActiveConnection = Agas}
        r.Open("Select T, TrType, PayAmt, PayState, SendBritetorStatus, SendBritetorMsg From Paylog Where TxnId='" & txnId & "' Order By T, TrType")
        Do Until r.EOF
            ' Nulls print as "-", so "3 411 50000 00 - -" is a row with PayState 00 and no send
            ' status or message.
            rows.Add(String.Join(" ", Enumerable.Range(0, 6).Select(Function(i) If(IsDBNull(r.Fields(i).Value), "-", CStr(r.Fields(i).Value)))))
            r.MoveNext()
        Loop
        r.Close()
        Return rows.ToArray()
    End Function

    Private Function Trans(txnId As String, pointSpent As Long) As PLXID.BritetorTransRecord
        Return New PLXID.BritetorTransRecord With {.BritetorId = Member, .TransType = 19, .ProductId = "P95", .ProductQuantity = 4, .Amount = 100000, .PointSpent = pointSpent, .TxnId = txnId, .StoreCode = "POS1"}
    End Function

    <Fact>
    Public Sub AuthBritetorServiceGetsTheTokenForTheStoredLogin()
        Dim token As String = "old"
        Assert.True(PLXID.AuthBritetorService(RS, token, New StringBuilder))
        Assert.NotEqual("", token)
        Assert.NotEqual("old", token)
        ' Replaces the stored login with one that has no password, so the next token request
        ' fails.
        RS.Open("Update MD.rpttemps set TEMPFILE='" & BosBase.BUtils.AyCompress("{""username"":""pos01""}") & "'")
        Assert.False(PLXID.AuthBritetorService(RS, token, New StringBuilder))
        Assert.Equal("", token)
    End Sub

    <Fact>
    Public Sub InitPaymentAndUpdatePayStateMarksThePaymentRow()
        ServicesStandIn.Loyalty.Members(Member) = New ServicesStandIn.LoyaltyMember
        ' The T "3" row is the payment row that the final "3" argument targets; the T "9" row must
        ' stay untouched.
        AddPaylog("T1", "3", 50000) : AddPaylog("T1", "9", 100)
        Dim pay As New PLXID.BritetorPayment With {.RequestId = "R1", .BritetorId = Member, .TxnId = "T1", .MoneyAmount = 50000,
            .Products = New List(Of PLXID.Product) From {New PLXID.Product With {.ProductId = "P95", .ProductQuantity = 2D}}}
        Assert.True(PLXID.InitPaymentAndUpdatePayState(RS, pay, New StringBuilder, "3"))
        Assert.Equal({"3 411 50000 00 - -", "9 411 100 - - -"}, Paylog("T1"))
        AddPaylog("T2", "3", 0) : AddPaylog("T2", "9", 100)
        pay.TxnId = "T2" : pay.MoneyAmount = 0
        Assert.False(PLXID.InitPaymentAndUpdatePayState(RS, pay, New StringBuilder, "3"))
        ' On failure every row of the txn gets PayState -1, not only the T "3" row.
        Assert.Equal({"3 411 0 -1 - -", "9 411 100 -1 - -"}, Paylog("T2"))
    End Sub

    <Fact>
    Public Sub SendSingleBritetorTransAndHandelRecordsTheSendState()
        Dim voucher As Long, code As String = "", msg As String = ""
        AddPaylog("T1", "1", 100000)
        ' The member isn't in the Loyalty table yet, so the service answers 404 and the call
        ' returns False.
        Assert.False(PLXID.SendSingleBritetorTransAndHandel(RS, Trans("T1", 0), voucher, code, msg, New StringBuilder))
        ' A failed send stores status -2 and the service's message on the row.
        Assert.Equal({"1 411 100000 - -2 404 : britetorId " & Member & " not found"}, Paylog("T1"))
        ServicesStandIn.Loyalty.Members(Member) = New ServicesStandIn.LoyaltyMember
        ' Resending the same txn after adding the member overwrites the failure: status 1, message
        ' cleared.
        Assert.True(PLXID.SendSingleBritetorTransAndHandel(RS, Trans("T1", 0), voucher, code, msg, New StringBuilder))
        Assert.Equal({"1 411 100000 - 1 -"}, Paylog("T1"))
        Assert.Equal(100L, ServicesStandIn.Loyalty.Members(Member).Points)
    End Sub

    <Fact>
    Public Sub SpentPointsSplitIntoAVoucherRowAndARewardRow()
        ServicesStandIn.Loyalty.Members(Member) = New ServicesStandIn.LoyaltyMember With {.Points = 500, .VoucherPoints = 30}
        Dim voucher As Long, code As String = "", msg As String = ""
        AddPaylog("T1", "1", 100000) : AddPaylog("T1", "9", 100)
        Assert.True(PLXID.SendSingleBritetorTransAndHandel(RS, Trans("T1", 100), voucher, code, msg, New StringBuilder))
        Assert.Equal(30L, voucher)
        ' The T "9" point row becomes two T "8" rows: a 416 row for the 30 covered by vouchers and
        ' a 701 row for the remaining 100 - 30 = 70.
        Assert.Equal({"1 411 100000 - 1 -", "8 416 30 00 1 -", "8 701 70 00 1 -"}, Paylog("T1"))
        ' All from vouchers: the point row becomes the voucher row; none left: it stays a reward row.
        ServicesStandIn.Loyalty.Members(Member).VoucherPoints = 200
        AddPaylog("T2", "9", 100)
        Assert.True(PLXID.SendSingleBritetorTransAndHandel(RS, Trans("T2", 100), voucher, code, msg, New StringBuilder))
        Assert.Equal({"8 416 100 00 1 -"}, Paylog("T2"))
        ServicesStandIn.Loyalty.Members(Member).VoucherPoints = 0
        AddPaylog("T3", "9", 100)
        Assert.True(PLXID.SendSingleBritetorTransAndHandel(RS, Trans("T3", 100), voucher, code, msg, New StringBuilder))
        ' With no voucher points the row keeps T "9" and becomes a 701 row for the full 100.
        Assert.Equal({"9 701 100 00 1 -"}, Paylog("T3"))
    End Sub

    <Fact>
    Public Sub PayLogRepositoryRecordsNotifyStateAndDocumentReferences()
        AddPaylog("T1", "8", 30) : AddPaylog("T1", "1", 100000)
        ' Makes the T "8" row the 416 row, which UpdateZaltalioRefToPaylog selects by TrType.
        Exec(Agas, "Update Paylog set TrType='416' where T='8'")
        PayLogRepository.UpdateSendAppNotifyState(Agas, "1", "T1")
        PayLogRepository.UpdateZaltalioRefToPaylog(Agas, "EINV-7", "B42", "T1", "416")
        Dim r As New ADODB.Recordset With {.ActiveConnection = Agas}
        r.Open("Select T, SendNotifyStatus, EINV, ZaltalioRef From Paylog Order By T")
        Assert.Equal("1 1 - -", String.Join(" ", Enumerable.Range(0, 4).Select(Function(i) If(IsDBNull(r.Fields(i).Value), "-", CStr(r.Fields(i).Value)))))
        r.MoveNext()
        ' Only the 416 row receives EINV-7 and B42, while both rows get the notify state.
        Assert.Equal("8 1 EINV-7 B42", String.Join(" ", Enumerable.Range(0, 4).Select(Function(i) If(IsDBNull(r.Fields(i).Value), "-", CStr(r.Fields(i).Value)))))
        r.Close()
    End Sub
End Class

Imports System.Web
Imports Newtonsoft.Json.Linq
Imports ServicesStandIn
Imports Xunit

Public Class EscPortalTests
    Private Shared ReadOnly SaleDate As Long = Ay("1/3/2011 10:00")

    ''' <summary>A page of station 1 (CH01, key K1) whose sysparams point ESC and Portal at the services stand-in.</summary>
    Private Shared Function ServicesPage(form() As String, ParamArray rows() As String) As ADODB.Recordset
        ' The service starts first, because its URL goes into the sysparams below.
        Dim url As String = Server.Start()
        Dim RS = OpenSalePage(form, rows)
        ' The service reads the same schema as the page, taken from the session's U_Schema.
        Server.Database = "Provider=SQLOledb;Server=127.0.0.1;Database=" & CStr(HttpContext.Current.Session("U_Schema"))
        ' The portal accepts user "portal" with password "pw", which matches the PORTAL_USR and
        ' PORTAL_PWD rows below.
        Portal.Users("portal") = "pw"
        For Each p As String() In {({"ESC_URL", url & "/esc"}), ({"ESC_BTIMEOUT", "5000"}), ({"ESC_AR_CLEAR_MODE", "1"}), ({"ESC_GL_TCODES", "GL1"}),
                                   ({"PORTAL_URL_AUTH", url & "/portal/auth"}), ({"PORTAL_USR", "portal"}), ({"PORTAL_PWD", "pw"}), ({"PORTAL_TIMEOUT", "5000"}),
                                   ({"PORTAL_URL_CHECKQUOTA", url & "/portal/quota/check"}), ({"PORTAL_URL_PUTDATA", url & "/portal/data"})}
            RS.Open("Insert into MD.sysparams (C, sysvalue) values ('" & p(0) & "', '" & p(1) & "')")
        Next
        ' Station CH01 with key K1 is the station the service accepts for the handshake.
        RS.Open("Insert into POS (I, C, K1) values (1, 'CH01', 'K1')")
        Return RS
    End Function

    ''' <summary>
    ''' A Shared generator gives each test its own batch number. Transactions and purchases stay in
    ''' the service's Shared stores between tests and are keyed by batch.
    ''' </summary>
    Private Shared ReadOnly Numbers As New Random()

    Private Shared Function NewBatch() As Long
        Return Numbers.Next(100000, 999999999)
    End Function

    <Fact>
    Public Sub EscFuncShakesHandsAndSendsTheCall()
        Dim RS = ServicesPage({})
        Dim batch As Long = NewBatch()
        Dim isError As Boolean, code As String = "", msg As String = "", result As String = ""
        ' The semicolon-separated line ends with the amount 300,000 twice. The new String adds
        ' eleven empty fields before it.
        EvalTR.ESC_Func(RS, "OPNAME=T&OPTYPE=I&TCode=401&OrderI=9&CreditI=3&TranB=" & batch & "&TranLines=1;7;2;0;100;" & New String(";"c, 11) & ";300000;300000", isError, code, msg, result, 1)
        Assert.False(isError, msg)
        Assert.Equal("1", result)
        ' A successful handshake leaves a non-empty value in session "1_MKSK".
        Assert.NotEqual("", CStr(HttpContext.Current.Session("1_MKSK")))
        Assert.Equal(300000D, Esc.Transactions("CC1|CH01|" & batch).Amount)
    End Sub

    <Fact>
    Public Sub EscFuncReportsARefusedHandshakeAndAnUnreachableService()
        Dim RS = ServicesPage({})
        ' The session now names station CH02 instead of CH01, so the handshake is refused with 301
        ' and no key is stored.
        HttpContext.Current.Session("U_POSNAME") = "CH02"
        Dim isError As Boolean, code As String = "", msg As String = "", result As String = ""
        EvalTR.ESC_Func(RS, "OPNAME=T", isError, code, msg, result, 1)
        Assert.True(isError)
        Assert.Equal("301", code)
        Assert.Null(HttpContext.Current.Session("1_MKSK"))

        ' A session entry for the sysparam takes the place of the stored URL. Port 1 is expected
        ' to be unreachable, which gives code 408.
        HttpContext.Current.Session("SYSPARAMVAL_ESC_URL") = "http://127.0.0.1:1/esc"
        ' isError is passed by reference and still holds True from the first call.
        isError = False
        EvalTR.ESC_Func(RS, "OPNAME=T", isError, code, msg, result, 1)
        Assert.True(isError)
        Assert.Equal("408", code)
    End Sub

    Private Shared Function CreditLineRows(batch As Long) As String()
        ' The sale line in batch B uses customer 7 and area 2, and contract 9 holds CreditI 3 for
        ' that customer at station 1.
        Return {"Insert into MD.CreditArea (I, CAcct, AreaScope) values (2, '131', 1)",
                "Insert into v_Cust2POS (I, Cust, POS, Role, CreditI, DateFrom, DateTo) values (9, 7, 1, 2, 3, " & Ay("1/1/2011 00:00") & ", " & Ay("31/12/2011 00:00") & ")",
                "Insert into T2011 (I, B, ET, T, TT, D, N, SysD, SysV, RefI, SrcID, waterID, I9, I11, dstId, Amt, DispAmt) values (1, " & batch & ", 1, '401', 401, " & SaleDate & ", 'HD01', " & SaleDate & ", 1, 0, 7, 100, '2', 'AA/11E', 1, 300000, 300000)"}
    End Function

    <Fact>
    Public Sub PutEscSendsTheBatchsCreditLines()
        Dim batch As Long = NewBatch()
        Dim RS = ServicesPage({}, CreditLineRows(batch))
        Dim isError As Boolean, code As String = "", msg As String = ""
        ' An empty result means the batch was sent. The service records it under company, station
        ' and batch.
        Assert.Equal("", EvalTR.PutESC(RS, "1", "CC1", isError, code, msg, False, "401", batch))
        Dim sent As EscTransaction = Esc.Transactions("CC1|CH01|" & batch)
        Assert.Equal("9", sent.OrderI)
        Assert.Equal("3", sent.CreditI)
        Assert.Equal(300000D, sent.Amount)
    End Sub

    <Fact>
    Public Sub PutEscQueuesARefusedSendInTheSyncLog()
        Dim batch As Long = NewBatch()
        Dim RS = ServicesPage({}, CreditLineRows(batch))
        Dim isError As Boolean, code As String = "", msg As String = ""
        ' The first send stores the batch, so a second send of the same batch is refused with 403.
        EvalTR.PutESC(RS, "1", "CC1", isError, code, msg, False, "401", batch)
        isError = False
        ' isError is reset because the previous call may have set it.
        Assert.StartsWith("Không kết nối được với trung tâm dữ liệu! /Error = 403 /", EvalTR.PutESC(RS, "1", "CC1", isError, code, msg, False, "401", batch))
        ' The refused send is expected to be queued as an ESCSynchLog insert in SQLLog row -2.
        RS.Open("Select TB, SQL From SQLLog Where I=-2")
        Assert.Equal("ESC", RS.Fields(0).Value)
        Assert.Contains("Insert Into ESCSynchLog", CStr(RS.Fields(1).Value))
        RS.Close()
    End Sub

    Private Shared Function Products(qty As Decimal) As JToken
        ' A single P95 line is built, with an amount equal to qty times 20,000.
        Return JToken.FromObject(New List(Of EvalTR.PProduct) From {New EvalTR.PProduct("P95", "Xăng RON 95", qty, 20000, qty * 20000, 0)})
    End Function

    <Fact>
    Public Sub PortalCheckAnswersTheQuotaOfEachProduct()
        Dim RS = ServicesPage({})
        Dim cust As String = "KH" & NewBatch()
        Portal.Quotas(cust & "|P95") = New PortalQuota With {.QuotaId = 501, .Total = 100}
        Dim quota As New Hashtable, log As String = ""
        ' 30 is within the quota of 100, so the check passes and maps P95 to quota 501.
        Assert.Equal("", EvalTR.PortalCheck(RS, New JObject From {{"custCode", cust}, {"productList", Products(30)}}, quota, log))
        Assert.Equal(501L, quota("P95"))
        ' 101 is over the quota of 100, so the product is refused with an "@;" message.
        Assert.Equal("@;Mặt hàng P95 - Xăng RON 95 không đủ hạn mức Portal!", EvalTR.PortalCheck(RS, New JObject From {{"custCode", cust}, {"productList", Products(101)}}, New Hashtable, log))
        RS.Open("Update MD.sysparams Set sysvalue='wrong' Where C='PORTAL_PWD'")
        ' A wrong portal password fails authentication, and the portal's error code is passed on
        ' after "@;".
        Assert.StartsWith("@;ErrCode=01-001-01. ErrMsg=", EvalTR.PortalCheck(RS, New JObject From {{"custCode", cust}, {"productList", Products(1)}}, New Hashtable, log, False))
    End Sub

    <Fact>
    Public Sub PutPortalStoresTheSaleAgainstTheQuota()
        Dim cust As String = "KH" & NewBatch()
        ' The form sells 30 of P95 to the new customer and carries a vehicle number and a driver.
        Dim RS = ServicesPage({"elmCode1", "1", "src1", cust & " - Công ty A", "waterMaxLines1", "2", "i1_0__1", "P95 - Xăng RON 95",
                               "i1_6__1", "30", "i1_7__1", "20 000", "i1_16__1", "600 000", "i7200_11__1", "51A-12345", "i7200_14__1", "Tài xế A"})
        Portal.Quotas(cust & "|P95") = New PortalQuota With {.QuotaId = 501, .Total = 100}
        Dim batch As Long = NewBatch()
        Dim timeout As Integer, isErr As Boolean, resCode As String = "", msg As String = "", log As String = ""
        ' The token and timeout obtained here are passed to PutDataPortal.
        Dim token As String = EvalTR.GetTokenPortal(RS, timeout, isErr, msg, log)
        EvalTR.PutDataPortal(RS, token, timeout, isErr, resCode, msg, New Hashtable From {{"P95", 501L}}, "9", batch, False, SaleDate, log)
        Assert.False(isErr, msg)
        ' The portal stores the purchase under the batch, with the form's customer, vehicle, quota
        ' and quantity.
        Assert.Equal("02-003-00", resCode)
        Dim stored As JObject = Portal.Purchases(batch)
        Assert.Equal(cust, CStr(stored("custCode")))
        Assert.Equal("51A-12345", CStr(stored("vehicleNo")))
        Assert.Equal(501L, CLng(stored("productList")(0)("quotaId")))
        Assert.Equal(30D, CDec(stored("productList")(0)("qty")))
        ' After 30 of 100 has been used, 71 exceeds the remaining 70 and is refused.
        Assert.StartsWith("@;Mặt hàng P95", EvalTR.PortalCheck(RS, New JObject From {{"custCode", cust}, {"productList", Products(71)}}, New Hashtable, log))

        ' Sending the same batch a second time is refused with 02-003-01.
        EvalTR.PutDataPortal(RS, token, timeout, isErr, resCode, msg, New Hashtable From {{"P95", 501L}}, "9", batch, False, SaleDate, log)
        Assert.True(isErr)
        Assert.Equal("02-003-01", resCode)
        ' The refused send is expected to be queued as a PORTALSynchLog insert in SQLLog row -2.
        RS.Open("Select TB, SQL From SQLLog Where I=-2")
        Assert.Equal("PORTAL", RS.Fields(0).Value)
        Assert.Contains("Insert Into PORTALSynchLog", CStr(RS.Fields(1).Value))
        RS.Close()
    End Sub
End Class

' Calls a remote points and payment web service and records the outcome in a second ADODB
' database; the nested classes are the JSON request and response contracts that Newtonsoft.Json
' maps by the property names in their attributes. Each service call first runs AuthBritetorService
' to get an access token, then posts a serialized request carrying that token, and treats a
' statusCode of "1" as success. InitPaymentAndUpdatePayState and SendSingleBritetorTransAndHandel
' wrap those calls: they open the second database through OpenDBAgasFromZaltalio and write the
' result through PayLogRepository keyed by the transaction id. The timeout for every request comes
' from the one parameter KTM_BRITETOR_TIMEOUT, and the caller's sbLog collects a trace across all
' the nested calls.
Imports ADODB
Imports BOSG

Imports BosBase.BUtils
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebUtils.WebServiceUtility

Public Module PLXID
    ''' <summary>
    ''' Both success constants are compared as strings against the statusCode fields of the
    ''' responses, so a numeric 1 only matches once it has been read into a String property or
    ''' variable.
    ''' </summary>
    Public Const BRITETOR_INIT_PAYMENT_SUCESSFUL As String = "1"
    Public Const BRITETOR_TRANS_RECORD_SUCESSFUL As String = "1"

    ''' <summary>
    ''' SendSingleBritetorTrans builds this envelope with a fresh GUID as RequestId, the local time
    ''' in DateTimeFormat as RequestDate, and exactly one record in Data; Client is sent as "APP"
    ''' unless it is overwritten.
    ''' </summary>
    Public Class BritetorTransRequest
        <JsonProperty("requestId")>
        Public Property RequestId As String

        <JsonProperty("requestDate")>
        Public Property RequestDate As String

        <JsonProperty("client")>
        Public Property Client As String = "APP"

        <JsonProperty("data")>
        Public Property Data As List(Of BritetorTransRecord)
    End Class

    ''' <summary>
    ''' A single sales transaction that the caller fills in. SendSingleBritetorTransAndHandel reads
    ''' PointSpent and TxnId from it before sending, to choose how the pay log is updated.
    ''' </summary>
    Public Class BritetorTransRecord
        <JsonProperty("britetorId")>
        Public Property BritetorId As String

        <JsonProperty("transType")>
        <JsonConverter(GetType(APP_BRITETOR.TransTypeCustomConverter))>
        Public Property TransType As Integer

        <JsonProperty("payType")>
        Public Property PayType As Integer

        <JsonProperty("productId")>
        Public Property ProductId As String

        <JsonProperty("productUnit")>
        Public Property ProductUnit As String = "L"

        <JsonProperty("productQuantity")>
        Public Property ProductQuantity As Double

        <JsonProperty("amount")>
        Public Property Amount As Long

        <JsonProperty("remainingAmount")>
        Public Property RemainingAmount As Long

        <JsonProperty("pointEarned")>
        Public Property PointEarned As Long

        <JsonProperty("pointSpent")>
        Public Property PointSpent As Long

        <JsonProperty("appId")>
        Public Property AppId As String = "APP001"

        <JsonProperty("txnId")>
        Public Property TxnId As String

        <JsonProperty("storeName")>
        Public Property StoreName As String

        <JsonProperty("storeCode")>
        Public Property StoreCode As String

        <JsonProperty("note")>
        Public Property Note As String

        <JsonProperty("partnerId")>
        Public Property PartnerId As String

        <JsonProperty("invoiceCode")>
        Public Property InvoiceCode As String

        <JsonProperty("transDate")>
        Public Property TransDate As String

        ''' <summary>
        ''' Sent as 4 unless the caller sets another value. BritetorPayment uses the same default.
        ''' </summary>
        <JsonProperty("orderType")>
        Public Property OrderType As Integer = 4

        <JsonProperty("holdId")>
        Public Property HoldId As String
    End Class

    Public Class BritetorTransResponse
        <JsonProperty("responseId")>
        Public Property ResponseId As String

        <JsonProperty("statusCode")>
        Public Property StatusCode As String

        <JsonProperty("message")>
        Public Property Message As String

        <JsonProperty("data")>
        Public Property Data As List(Of TransDataItem)

        <JsonProperty("responseDate")>
        Public Property ResponseDate As String
    End Class

    ''' <summary>
    ''' One result for each submitted record. Only the first item is inspected: its StatusCode must
    ''' also be "1" for success, and on failure its StatusCode and Message become the caller's code
    ''' and msg.
    ''' </summary>
    Public Class TransDataItem
        <JsonProperty("statusCode")>
        Public Property StatusCode As String

        <JsonProperty("message")>
        Public Property Message As String

        <JsonProperty("txInfo")>
        Public Property TxInfo As TxInfo
    End Class

    ''' <summary>
    ''' Holds the record's details as returned by the service. This module reads only VoucherPoint;
    ''' RemainAmount is nullable so that a JSON null deserializes without error.
    ''' </summary>
    Public Class TxInfo
        <JsonProperty("britetorId")>
        Public Property BritetorId As String

        <JsonProperty("transType")>
        Public Property TransType As Integer

        <JsonProperty("payType")>
        Public Property PayType As Integer

        <JsonProperty("productId")>
        Public Property ProductId As String

        <JsonProperty("productUnit")>
        Public Property ProductUnit As String

        <JsonProperty("productQuantity")>
        Public Property ProductQuantity As Double

        <JsonProperty("amount")>
        Public Property Amount As Long

        <JsonProperty("remainAmount")>
        Public Property RemainAmount As Long?

        <JsonProperty("pointEarned")>
        Public Property PointEarned As Integer

        <JsonProperty("pointSpent")>
        Public Property PointSpent As Integer

        <JsonProperty("appId")>
        Public Property AppId As String

        <JsonProperty("txnId")>
        Public Property TxnId As String

        <JsonProperty("storeName")>
        Public Property StoreName As String

        <JsonProperty("storeCode")>
        Public Property StoreCode As String

        <JsonProperty("note")>
        Public Property Note As String

        <JsonProperty("partnerId")>
        Public Property PartnerId As String

        <JsonProperty("invoiceCode")>
        Public Property InvoiceCode As String

        <JsonProperty("transDate")>
        Public Property TransDate As String

        <JsonProperty("orderType")>
        Public Property OrderType As String

        <JsonProperty("txReqLog")>
        Public Property TxReqLog As String

        <JsonProperty("vehicleNumber")>
        Public Property VehicleNumber As String

        <JsonProperty("rewardPoint")>
        Public Property RewardPoint As Long

        <JsonProperty("voucherPoint")>
        Public Property VoucherPoint As Long
    End Class

    ''' <summary>
    ''' The day comes first, then the month, then a four-digit year and a 24-hour time. It is used
    ''' only for BritetorTransRequest.RequestDate.
    ''' </summary>
    Public Const DateTimeFormat As String = "dd-MM-yyyy HH:mm:ss"

    ''' <summary>
    ''' InitPayment serializes this object as-is for the init-payment endpoint. OrderType defaults
    ''' to 4 and Description to its fixed text unless the caller sets them.
    ''' </summary>
    Public Class BritetorPayment
        <JsonProperty("requestDate")>
        Public Property RequestDate As String

        <JsonProperty("requestId")>
        Public Property RequestId As String

        <JsonProperty("cusName")>
        Public Property CusName As String

        <JsonProperty("phoneNumber")>
        Public Property PhoneNumber As String

        <JsonProperty("idNumber")>
        Public Property IdNumber As String

        <JsonProperty("britetorId")>
        Public Property BritetorId As String

        <JsonProperty("txnId")>
        Public Property TxnId As String

        <JsonProperty("storeCode")>
        Public Property StoreCode As String

        <JsonProperty("orderId")>
        Public Property OrderId As String

        <JsonProperty("orderType")>
        Public Property OrderType As Integer = 4

        <JsonProperty("orderDate")>
        Public Property OrderDate As String

        <JsonProperty("voucher")>
        Public Property Voucher As String

        <JsonProperty("bankCode")>
        Public Property BankCode As String

        <JsonProperty("moneyAmount")>
        Public Property MoneyAmount As Long

        <JsonProperty("invoiceCode")>
        Public Property InvoiceCode As String

        <JsonProperty("description")>
        Public Property Description As String = "thanh toan tu zaltalio"

        <JsonProperty("products")>
        Public Property Products As List(Of Product)
    End Class

    ''' <summary>
    ''' Quantity is a Decimal here, while BritetorTransRecord.ProductQuantity is a Double.
    ''' </summary>
    Public Class Product
        <JsonProperty("productId")>
        Public Property ProductId As String

        <JsonProperty("productName")>
        Public Property ProductName As String

        <JsonProperty("productQuantity")>
        Public Property ProductQuantity As Decimal
    End Class

    ''' <summary>
    ''' Data stays an untyped JObject because InitPayment decides success from StatusCode alone.
    ''' </summary>
    Public Class BritetorPaymentResponse
        <JsonProperty("responseId")>
        Public Property ResponseId As String

        <JsonProperty("statusCode")>
        Public Property StatusCode As String

        <JsonProperty("message")>
        Public Property Message As String

        <JsonProperty("responseDate")>
        Public Property ResponseDate As String

        <JsonProperty("data")>
        Public Property Data As JObject
    End Class

    ''' <summary>
    ''' Hàm thực hiện xác thực token khi khởi tạo connect đến webService của BRITETOR
    ''' Hàm sẽ được gọi trước khi hàm gửi dữ liệu bán như để lấy token
    ''' </summary>
    ''' <param name="RS"></param>
    ''' <param name="accessToken">Nếu thông tin trả về đúng thì sẽ có token có được thông qua biến này</param>
    ''' <returns>True: Xác thực thành công, lấy được token
    ''' False: Xác thực không thành công hoặc lỗi</returns>
    Public Function AuthBritetorService(ByRef RS As Recordset, ByRef accessToken As String, ByRef sbLog As Text.StringBuilder) As Boolean
        Try
            ' Cleared first, so every path that returns False leaves the caller's token empty
            ' rather than holding a value from an earlier call.
            accessToken = ""
            Dim funName = "AuthBritetorService"
            Dim urlAuth As String = readsysparam(RS, "KTM_PLXID_URL_GET_TOKEN")
            Dim username = ""
            Dim password = ""
            Dim tokenTimeout As Integer
            ' TryParse leaves 0 when the parameter is missing or not numeric, so that case, like a
            ' zero or negative value, falls back to 5000.
            Integer.TryParse(readsysparam(RS, "KTM_BRITETOR_TIMEOUT"), tokenTimeout)
            If tokenTimeout <= 0 Then
                tokenTimeout = 5000
            End If
            Dim requestData As String
            ' The credential payload is not built in code: it is read from the MD.rpttemps row,
            ' run through AyDeCompress and posted unchanged, which is why the log masks it as ***.
            requestData = AyDeCompress(GetSQLVal(RS, "Select tempFile From MD.rpttemps Where C='KTM_PLXID_TOKEN'"))
            Dim responseString As String
            Dim statusCode As String
            Dim message As String

            sbLog.AppendLine($"{funName} - URL: {urlAuth}")
            sbLog.AppendLine($"{funName} - Request Data: ***")

            ' ServicePointManager is process-wide, so this line also fixes TLS 1.2 for every later
            ' request in the same AppDomain. The other two service calls set it again before
            ' posting.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' The Username scheme is used with an empty token here; the later calls switch to the
            ' Token scheme and pass the token returned by this call.
            responseString = WebServiceRequest(WebRequestMethods.Post, urlAuth, requestData, AuthenticationSchemes.Username, "", "application/json", tokenTimeout, Nothing)

            sbLog.AppendLine($"{funName} - Response: ***")

            ' Non-JSON text, or a missing statusCode or message property, raises an exception that
            ' the Catch logs, and the function then returns False.
            Dim jsonObject As JObject = JObject.Parse(responseString)
            statusCode = jsonObject.Property("statusCode").Value
            message = jsonObject.Property("message").Value

            ' A token is taken only when the status is "1" and data is a non-empty object; a
            ' success status with empty or non-object data still ends in False.
            If statusCode = BRITETOR_INIT_PAYMENT_SUCESSFUL Then
                Dim dataToken As JToken = jsonObject.Property("data").Value()
                If dataToken.Type = JTokenType.Object AndAlso dataToken.HasValues Then
                    accessToken = CType(dataToken, JObject).Property("accessToken").Value()
                    Return True
                End If
            End If
        Catch ex As Exception
            sbLog.AppendLine($"{"AuthBritetorService"} - Error: {ex.Message}")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Dùng để khởi tạo connect đến Api Britetor và thực hiện thanh toán bằng điểm Britetor
    ''' </summary>
    ''' <param name="RS"></param>
    ''' <param name="britetorPayment">Thông tin thanh toán truyền bên BRITETOR</param>
    ''' <returns></returns>
    Public Function InitPayment(ByRef RS As Recordset, ByVal britetorPayment As BritetorPayment, ByRef sbLog As Text.StringBuilder, Optional ByVal paymentType As String = "") As Boolean
        Try
            Dim accessToken As String = ""
            ' A new token is requested on every payment. The null check comes after the
            ' authentication call, so a Nothing payment still performs the token request before
            ' False is returned.
            If AuthBritetorService(RS, accessToken, sbLog) AndAlso Not britetorPayment Is Nothing Then
                Dim urlInit As String = readsysparam(RS, "KTM_BRITETOR_URL_INITPAYMENT")
                Dim initTimeout As Integer
                Integer.TryParse(readsysparam(RS, "KTM_BRITETOR_TIMEOUT"), initTimeout)
                If initTimeout <= 0 Then
                    initTimeout = 5000
                End If
                Dim requestData As String


                Dim responseString As String = ""


                sbLog.AppendLine($"InitPayment - URL: {urlInit}")
                ' Unlike the token request, the full payment payload and the response are written
                ' to the log unmasked.
                sbLog.AppendLine($"InitPayment - Request Data: {JsonConvert.SerializeObject(britetorPayment, Formatting.None)}")

                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                requestData = JsonConvert.SerializeObject(britetorPayment)
                responseString = WebServiceRequest(WebRequestMethods.Post, urlInit, requestData, AuthenticationSchemes.Token, accessToken, "application/json", initTimeout, Nothing)

                sbLog.AppendLine($"InitPayment - Response: {responseString}")

                ' IsValidJson takes the response ByRef and trims it in place. A body that is empty
                ' or not JSON falls through to False without an exception.
                If IsValidJson(responseString) Then
                    Dim result = JsonConvert.DeserializeObject(Of BritetorPaymentResponse)(responseString)
                    ' Success depends only on the top-level statusCode; the contents of Data are
                    ' not checked.
                    If Not result Is Nothing AndAlso result.StatusCode = BRITETOR_INIT_PAYMENT_SUCESSFUL Then
                        Return True
                    End If
                End If

            End If
        Catch ex As Exception
            sbLog.AppendLine($"InitPayment - Error: {ex.Message}")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Dùng để khởi tạo connect đến PLXID bên BRITETOR và thực hiện thanh toán bằng điểm Britetor và cập nhật logAGas về trạng thái thanh toán
    ''' </summary>
    ''' <param name="RS">Recordset</param>
    ''' <param name="britetorPayment">Thông tin thanh toán truyền bên BRITETOR</param>
    ''' <returns></returns>
    Public Function InitPaymentAndUpdatePayState(ByRef RS As Recordset, ByVal britetorPayment As BritetorPayment, ByRef sbLog As Text.StringBuilder, Optional ByVal paymentType As String = "") As Boolean
        Dim ConnAgas As ADODB.Connection = Nothing
        Dim paid As Boolean = False
        Try
            ' The connection is opened before the payment is attempted, so a configuration or
            ' connection failure throws into the Catch and no payment request is sent.
            OpenDBAgasFromZaltalio(RS, ConnAgas)

            ' Both outcomes are written against britetorPayment.TxnId: "00" together with
            ' paymentType when the payment is accepted, "-1" with an empty type when it is not.
            If InitPayment(RS, britetorPayment, sbLog, paymentType) Then
                ' The flag is set before the pay-log write, so if that write throws after the
                ' remote payment was accepted, the Catch still returns True.
                paid = True
                PayLogRepository.UpdatePayState(ConnAgas, "00", britetorPayment.TxnId, paymentType)

                Return True
            Else
                PayLogRepository.UpdatePayState(ConnAgas, "-1", britetorPayment.TxnId, "")
            End If
        Catch ex As Exception
            sbLog.AppendLine($"{"InitPaymentAndUpdatePayState"} - Error: {ex.Message}")
            If paid Then Return True
        Finally
            ' The Finally closes the connection only when it reached the open state; if the open
            ' attempt failed there is nothing to close.
            If ConnAgas IsNot Nothing AndAlso ConnAgas.State = ADODB.ObjectStateEnum.adStateOpen Then
                mdef.CloseDB(ConnAgas)
            End If
        End Try
        Return False
    End Function

    Private Sub OpenDBAgasFromZaltalio(ByRef RS As Recordset, ByRef ConnAgas As ADODB.Connection)
        ' VB Split treats ",;" as one two-character separator; for example "A,;B,;C,;D,;E" gives
        ' five parts, read in order as provider, server, database, user and password. Any parts
        ' after the fifth are ignored.
        Dim ConnectionString() As String = Split(AyDeCompress(readsysconfig(RS, "TDHDBCONNECT")), ",;")

        If ConnectionString.Length < 5 Then
            Throw New IndexOutOfRangeException("Thiếu thông tin cấu hình Database AGAS")
        End If
        Dim connstring As String = "Provider=" & ConnectionString(0) & ";Server=" & ConnectionString(1) & ";Database=" & ConnectionString(2) & ";User ID=" & ConnectionString(3) & ";Password=" & ConnectionString(4)

        ConnAgas = New ADODB.Connection
        Try
            ' The -1 options argument is ADODB's unspecified connect option, so the open runs
            ' synchronously.
            ConnAgas.Open(connstring, "", "", -1)
        Catch ex As Exception
            ' The original exception text, including its stack, is folded into the message of a
            ' new exception, which propagates to the caller's Catch.
            Throw New Exception("Mở connection tới Agas k thành công: " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Thực hiện gửi thông tin giao dịch bán hàng (Trong zaltaLio) lên cho bên BRITETOR
    ''' </summary>
    ''' <param name="RS">Recordset</param>
    ''' <param name="britetorTransData">Thông tin giao dịch cần gửi lên cho bên Britetor</param>
    ''' <returns>True: Gửi giao dịch thành công không có lỗi 
    ''' False: Lỗi hoặc gửi giao dịch không thành công</returns>
    Public Function SendSingleBritetorTransAndHandel(ByRef RS As Recordset, britetorTransData As BritetorTransRecord, ByRef voucherPoint As Long, ByRef sendCode As String, ByRef sendMsg As String, ByRef sbLog As Text.StringBuilder) As Boolean
        Dim connAgas As ADODB.Connection = Nothing
        Dim rsAgas As New ADODB.Recordset
        Try
            Dim payNeedSend As Long
            ' PointSpent and TxnId are captured before the send, and the pay-log branch below is
            ' chosen from the request's PointSpent, not from anything the service returns.
            Dim pointSpent = britetorTransData.PointSpent
            Dim txnId = britetorTransData.TxnId
            OpenDBAgasFromZaltalio(RS, connAgas)
            ' Binding the recordset to this connection is what lets HandleMixedSourceTransaction
            ' run its GetSQLVal query against the second database.
            rsAgas.ActiveConnection = connAgas

            ' On failure the state is set to "-2", with a log text such as "Unknown : No message"
            ' built from the code and message that SendSingleBritetorTrans filled in.
            If Not SendSingleBritetorTrans(RS, britetorTransData, sendCode, sendMsg, voucherPoint, sbLog) Then
                Dim logMessage As String = $"{sendCode} : {sendMsg}"
                PayLogRepository.UpdateSendBritetorState(connAgas, "-2", logMessage, txnId)
                Return False
            ElseIf pointSpent <= 0 Then
                PayLogRepository.UpdateSendBritetorState(connAgas, "1", "", txnId)
                Return True

            Else
                ' The clamp keeps voucherPoint between 0 and pointSpent, and because it is ByRef
                ' the caller sees the clamped value. With pointSpent 100: a voucher of 30 gives 30
                ' and 70 (the mixed branch), 150 gives 100 and 0 (the first branch), and -5 gives
                ' 0 and 100 (the second branch). Since the two parts add up to a positive
                ' pointSpent, exactly one branch runs.
                voucherPoint = Math.Min(pointSpent, Math.Max(voucherPoint, 0))
                payNeedSend = pointSpent - voucherPoint
                If voucherPoint > 0 AndAlso payNeedSend = 0 Then
                    PayLogRepository.UpdateSendBritetorStateAndPointType(connAgas, "1", "", "416", txnId, "8")
                ElseIf voucherPoint = 0 AndAlso payNeedSend > 0 Then
                    PayLogRepository.UpdateSendBritetorStateAndPointType(connAgas, "1", "", "701", txnId, "")
                ElseIf voucherPoint > 0 AndAlso payNeedSend > 0 Then
                    HandleMixedSourceTransaction(connAgas, rsAgas, txnId, voucherPoint, payNeedSend)
                End If
                Return True
            End If
        Catch ex As Exception
            ' Any exception, including one from a pay-log write after a successful send, is logged
            ' and reported as False.
            sbLog.AppendLine($"{"SendSingleBritetorTransAndHandel"} - Error: {ex.Message}")
            Return False
        Finally
            ' This only drops the reference; the connection itself is closed by the check that
            ' follows.
            If rsAgas IsNot Nothing Then rsAgas = Nothing
            If connAgas IsNot Nothing AndAlso connAgas.State = ADODB.ObjectStateEnum.adStateOpen Then
                mdef.CloseDB(connAgas)
            End If
        End Try
    End Function
    'xu ly cung khach hang ma vua la no tien vua thanh toan bang diem
    Private Sub HandleMixedSourceTransaction(ByRef connAgas As ADODB.Connection, ByRef rsAgas As ADODB.Recordset, txnId As String,
        voucherPoint As Decimal, rewardPoint As Decimal)
        Dim totalPoint As Decimal = 0
        Dim costPriceDebtx As Decimal = 0
        Dim costPriceEarnPoint As Decimal = 0
        ' Reads PayPrice from the T = 9 pay-log row of this transaction, with quotes in txnId
        ' doubled. If that value does not parse or is not positive, both ratios stay 0.
        If Decimal.TryParse(GetSQLVal(rsAgas, $"Select PayPrice From PayLog where Txnid = '{Replace(txnId, "'", "''")}' And T = 9 "), totalPoint) AndAlso totalPoint > 0D Then
            ' Example: voucherPoint 30, rewardPoint 70 and totalPoint 200 give costPriceDebtx 0.15
            ' and costPriceEarnPoint round(100/200) - 0.15 = 0.35. Deriving the second ratio from
            ' the rounded combined ratio makes the two always sum to that combined ratio.
            costPriceDebtx = Math.Round(voucherPoint / totalPoint, 4, MidpointRounding.AwayFromZero)
            costPriceEarnPoint = Math.Round((voucherPoint + rewardPoint) / totalPoint, 4, MidpointRounding.AwayFromZero) - costPriceDebtx
        End If
        ' The rewardPoint argument here receives payNeedSend, the part of the points not covered
        ' by the voucher.
        PayLogRepository.UpdateSendBritetorStateAndClonePointType(connAgas, "1", "", voucherPoint,
            costPriceDebtx, rewardPoint, costPriceEarnPoint, txnId)
    End Sub

    ''' <summary>
    ''' Thực hiện gửi thông tin giao dịch bán hàng (Trong zaltaLio) lên cho bên BRITETOR
    ''' </summary>
    ''' <param name="RS">Recordset</param>
    ''' <param name="britetorTransData">Thông tin giao dịch cần gửi lên cho bên Britetor</param>
    ''' <returns>True: Gửi giao dịch thành công không có lỗi 
    ''' False: Lỗi hoặc gửi giao dịch không thành công</returns>
    Public Function SendSingleBritetorTrans(ByRef RS As Recordset, britetorTransData As BritetorTransRecord, ByRef code As String, ByRef msg As String, ByRef voucherPoint As Long, ByRef sbLog As Text.StringBuilder) As Boolean
        Try
            Dim accessToken As String = ""
            ' A Nothing record, or a failed authentication, returns False without touching code or
            ' msg, so the caller receives whatever values it passed in.
            If AuthBritetorService(RS, accessToken, sbLog) AndAlso Not britetorTransData Is Nothing Then
                Dim txnId = britetorTransData.TxnId
                Dim requestData As New BritetorTransRequest With {
                    .RequestId = Guid.NewGuid.ToString(),
                    .RequestDate = Date.Now.ToString(DateTimeFormat),
                    .Data = New List(Of BritetorTransRecord) From {
                        britetorTransData
                    }
                }
                Dim urlSendTrans As String = readsysparam(RS, "KTM_BRITETOR_URL_TRANS_RECORD")
                Dim sendTransTimeout As Integer
                Integer.TryParse(readsysparam(RS, "KTM_BRITETOR_TIMEOUT"), sendTransTimeout)
                If sendTransTimeout <= 0 Then
                    sendTransTimeout = 5000
                End If
                Dim responseString As String = ""

                sbLog.AppendLine($"SendSingleBritetorTrans - URL: {urlSendTrans}")
                sbLog.AppendLine($"SendSingleBritetorTrans - Request Data: {JsonConvert.SerializeObject(requestData, Formatting.None)}")

                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                ' The request is serialized again for sending; the content is the same as the line
                ' written to the log.
                responseString = WebServiceRequest(WebRequestMethods.Post, urlSendTrans, JsonConvert.SerializeObject(requestData), AuthenticationSchemes.Token, accessToken, "application/json", sendTransTimeout, Nothing)

                sbLog.AppendLine($"SendSingleBritetorTrans - Response: {responseString}")

                If IsValidJson(responseString) Then
                    Dim result = JsonConvert.DeserializeObject(Of BritetorTransResponse)(responseString)
                    ' Three checks must all pass for success: the top-level status is "1", Data is
                    ' non-empty, and the first item's status is "1". Any further items are not
                    ' examined.
                    If Not result Is Nothing AndAlso result.StatusCode = BRITETOR_TRANS_RECORD_SUCESSFUL AndAlso Not result.Data Is Nothing AndAlso result.Data.Count > 0 AndAlso result.Data(0).StatusCode = BRITETOR_TRANS_RECORD_SUCESSFUL Then
                        ' The voucher value comes from the first item's TxInfo;
                        ' SendSingleBritetorTransAndHandel clamps it afterwards.
                        voucherPoint = result.Data(0).TxInfo.VoucherPoint
                        code = BRITETOR_TRANS_RECORD_SUCESSFUL
                        msg = ""
                        Return True
                    End If
                    'Lỗi
                    code = "Unknown"
                    msg = "No message"
                    If Not result Is Nothing AndAlso Not result.Data Is Nothing AndAlso result.Data.Any Then
                        Dim firstData As PLXID.TransDataItem = result.Data.First
                        If Not firstData.StatusCode Is Nothing Then
                            code = firstData.StatusCode.ToString()
                        End If
                        If Not firstData.Message Is Nothing Then
                            msg = firstData.Message
                        End If
                    End If
                    Return False
                End If

            End If
        Catch ex As Exception
            sbLog.AppendLine($"{"SendSingleBritetorTrans"} - Error: {ex.Message}")
            ' Only msg is replaced by the exception text; code keeps its earlier value.
            msg = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Str is ByRef, so the trim is visible to the caller. The cheap bracket check rejects most
    ''' non-JSON text before a full parse is tried, and any parse exception is swallowed and
    ''' reported as False.
    ''' </summary>
    Private Function IsValidJson(ByRef Str As String) As Boolean
        Str = Str.Trim()
        If (Str.StartsWith("{") AndAlso Str.EndsWith("}")) OrElse
                   (Str.StartsWith("[") AndAlso Str.EndsWith("]")) Then
            Try
                JToken.Parse(Str)
                Return True
            Catch
            End Try
        End If
        Return False
    End Function

End Module

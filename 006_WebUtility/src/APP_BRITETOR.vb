' Talks to the app's web service for fuel orders: it looks up a customer's pending fuel order for
' a point-of-sale transaction, reports a finished fuel order, and pushes a payment notification.
' Each public call runs its steps in the same order. It reads service URLs and timeouts from
' system parameters, loads the stored key pair through GetSQLVal and gets a bearer token from
' GetToken_AppBritetor. It then builds a SHA-256 checksum of selected request fields, RSA-encodes
' it with the public key, POSTs JSON and reads a status code. The order lookup and the order
' notification share the ResponseBRITETORApp envelope, while TransTypeCustomConverter translates
' payment-type codes between the app's numbering and the local numbering during JSON reads and
' writes.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports BOSBase
Imports JALBEZA

Public Module APP_BRITETOR
    ''' <summary>
    ''' Labels for payment-type codes, read by GetPaymentMethod. Codes 19, 29, 39 and 49 are the
    ''' point-earning variants of 1 to 4, which is why TransTypeCustomConverter writes them back as
    ''' 1 to 4.
    ''' </summary>
    Private paymentMethods As New Dictionary(Of Integer, String) From {
        {1, "Tiền mặt & có tích điểm"},
        {2, "Thẻ"},
        {3, "Dùng App ngân hàng quét QR Code trên POS"},
        {4, "POS quét QR Code trên App ngân hàng"},
        {5, "Trả hàng"},
        {6, "Tài khoản liên kết"},
        {7, "Ví điện tử"},
        {9, "Điểm"},
        {19, "TM + điểm"},
        {29, "Thẻ + điểm"},
        {39, "App quét QR từ POS + điểm"},
        {49, "POS quét QR từ APP + điểm"}
    }
    ''' <summary>
    ''' Labels for product-type codes, read by GetProductType; only 1 (bought) and 2
    ''' (gift/promotion) are known.
    ''' </summary>
    Private productTypes As New Dictionary(Of Integer, String) From {
        {1, "Sản phẩm mua"},
        {2, "Sản phẩm quà tặng/khuyến mãi"}
    }

    ''' <summary>
    ''' Finds the customer's open fuel order for the requested product and returns it through order.
    ''' The result string carries the error text: key, token and service failures all surface here
    ''' as a message rather than an exception. order is only assigned on a match, so callers must
    ''' check the string before reading order.
    ''' </summary>
    Public Function GetOrderCredit(ByRef RS As ADODB.Recordset, comC As String, posC As String, britetorId As String, britetorIdType As String, phoneNumber As String, licensePlate As String, requestedProductCode As String, ByRef order As BritetorOrderFuel, ByRef sbLog As System.Text.StringBuilder) As String
        Dim msg As String = ""
        Try
            sbLog.AppendLine(">> GET CREDIT IN BRITETOR APP!" & vbCrLf)

            ' 0. CHECKING...
            Dim britetorAppUrlGetOrderFuel As String = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_URL_GET_ORDER_FUEL")

            ' 1. ID_CHECK_1: LẤY KHÓA BẢO MẬT
            Dim B64_AySyncBRITETORAppPublicKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'")
            Dim syncBRITETORAppPublicKey As String = BUtils.AyDeCompress(B64_AySyncBRITETORAppPublicKey)
            Dim B64_AySyncBRITETORAppPrivateKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'")
            Dim syncBRITETORAppPrivateKey As String = BUtils.AyDeCompress(B64_AySyncBRITETORAppPrivateKey)
            ' Both keys must be present before any network call; here a missing key stops the
            ' lookup, whereas the two notify functions only log it and continue.
            If (String.IsNullOrWhiteSpace(syncBRITETORAppPublicKey) OrElse String.IsNullOrWhiteSpace(syncBRITETORAppPrivateKey)) Then
                msg = "PublicKey hoặc PrivateKey không hợp lệ."
                sbLog.AppendLine(msg)
                Return msg
            End If
            ' If TIMEOUT_SYNC is missing or not numeric, TryParse leaves 0, and GetOrdersInShop
            ' replaces it with 4000 through its ByRef parameter.
            Dim Timeout_TaxRis As Integer
            Integer.TryParse(ESC.readSysparamNotMdef(RS, "TIMEOUT_SYNC"), Timeout_TaxRis)
            Dim errMsg As String = ""
            ' Fetched before GetOrdersInShop because the token call also switches the process to
            ' TLS 1.2, which the order request relies on since it does not set the protocol
            ' itself.
            Dim tokenBritetorApp As String = GetToken_AppBritetor(RS, errMsg)

            ' Both values are normalised before they enter the JSON and the checksum, so the
            ' service receives the same values it hashes. Example: plate "51A12345B" becomes
            ' "51A12345" and id "000123" becomes "123"; an id made only of zeros becomes empty.
            licensePlate = CleanLicensePlate(licensePlate)
            britetorId = britetorId.TrimStart("0"c)
            ' requestDate uses local time in the dd-MM-yyyy HH:mm:ss form, the same form
            ' DateTimeSysStr parses.
            Dim json As New Dictionary(Of String, Object) From {
                {"requestId", System.Guid.NewGuid.ToString()},
                {"requestDate", System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss")},
                {"britetorId", britetorId},
                {"phoneNumber", phoneNumber},
                {"licensePlate", licensePlate}
            }
            ' >> Đặc thù: ID_CHECK_2: MÃ HÓA SHA-256 CHECKSUM 2 LẦN TRƯỚC KHI SEND QUA WEBSERVICE
            Dim checkLater As New RSA(syncBRITETORAppPublicKey, RSA_PEM.PEM_TYPE.PUBLIC)
            ' The fields are joined in the order requestId | requestDate | britetorId |
            ' phoneNumber | licensePlate and hashed to lowercase hex. Changing the order, the
            ' separator or any value after this line breaks the check on the receiving side.
            Dim plainTextSHA256CS As String = SecurityUtility.GenerateSHA256String(json("requestId") & " | " & json("requestDate") & " | " & json("britetorId") & " | " & json("phoneNumber") & " | " & json("licensePlate")).ToLower()
            ' checkSum is added after hashing so it is not part of its own input; the dictionary
            ' is then serialised with all six keys.
            json.Add("checkSum", checkLater.Encode(plainTextSHA256CS))

            ' 3. CONNECT TO WEB SERVICE...
            Dim britetorOrders As New List(Of BritetorOrderFuel)
            ' Picks the first returned order whose productCode equals requestedProductCode, whose
            ' statusOrder is 0, and whose shopOrderCode is this POS code or empty. Example: with
            ' orders (A, status 1) and (A, status 0, shop empty) and product A requested, the
            ' second is chosen. If the service answers 200 without a data list, FirstOrDefault
            ' receives Nothing and throws, and the catch turns that into the returned message.
            Dim britetorOrder As BritetorOrderFuel = GetOrdersInShop(RS, britetorAppUrlGetOrderFuel, json, tokenBritetorApp, Timeout_TaxRis, sbLog).FirstOrDefault(Function(o) o.productCode = requestedProductCode AndAlso o.statusOrder = 0 AndAlso (o.shopOrderCode = posC OrElse String.IsNullOrEmpty(o.shopOrderCode)))

            If britetorOrder IsNot Nothing Then
                order = britetorOrder
            Else
                msg = "Không tìm thấy đơn hàng nào phù hợp với yêu cầu."
            End If

        Catch ex As Exception
            Return ex.Message
        End Try

        ' A match returns an empty string; a no-match, missing keys and exceptions give a
        ' non-empty result.
        Return msg

    End Function

    ''' <summary>
    ''' Removes at most one trailing letter, so "AB1C" becomes "AB1" and "ABC" becomes "AB"; null,
    ''' empty or blank input is returned unchanged.
    ''' </summary>
    Public Function CleanLicensePlate(plate As String) As String
        If String.IsNullOrWhiteSpace(plate) Then
            Return plate
        End If

        Dim lastChar = plate(plate.Length - 1)
        If Char.IsLetter(lastChar) Then
            Return plate.Substring(0, plate.Length - 1)
        End If

        Return plate
    End Function
    ''' <summary>
    ''' Requests an access token with a form-encoded grant built from system parameters and returns
    ''' access_token. Every failure propagates as an exception to the caller: a missing auth URL, a
    ''' non-numeric BRITETOR_APP_TIMEOUT (CInt throws), a reply without access_token, or an empty
    ''' token.
    ''' </summary>
    Private Function GetToken_AppBritetor(RS As ADODB.Recordset, ByRef errMsg As String) As String

        Dim url = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_URL_AUTH")
        If String.IsNullOrEmpty(url) Then
            Throw New Exception("<br>Thiếu thông tin BRITETOR_APP_SERVICE_URL_AUTH")
        End If

        Dim usr = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_USR")
        Dim pwd = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_PWD")
        Dim clientId = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_CLIENT_ID")
        Dim grantType = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_GRANT_TYPE")
        Dim timeout As Integer = CInt(ESC.readSysparamNotMdef(RS, "BRITETOR_APP_TIMEOUT"))

        ' Each value is URL-encoded so characters such as & or = in the password cannot split the
        ' form fields.
        Dim bodyReq As String = String.Format("client_id={0}&username={1}&password={2}&grant_type={3}", HttpUtility.UrlEncode(clientId), HttpUtility.UrlEncode(usr), HttpUtility.UrlEncode(pwd), HttpUtility.UrlEncode(grantType))

        ' Enforce Tls12
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim json = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, bodyReq, WebServiceUtility.AuthenticationSchemes.Basic, "", "application/x-www-form-urlencoded", timeout)

        Dim token As String = ""

        Try
            ' If the reply has no access_token property, Property returns Nothing and reading
            ' Value throws; the catch rethrows that exception to the caller.
            token = CStr(JObject.Parse(json).Property("access_token").Value)

            If (String.IsNullOrEmpty(token)) Then
                Throw New Exception("<br>Lấy phiên đăng nhập thất bại.")
            End If


        Catch ex As Exception
            Throw ex
        End Try

        Return token
    End Function

    ''' <summary>
    ''' Response envelope shared by the order lookup and the order notification; data carries the
    ''' payload typed by T, either a list of orders or a plain string.
    ''' </summary>
    Private Class ResponseBRITETORApp(Of T)
        Public responseId As String
        Public responseDate As String
        Public statusCode As String
        Public message As String
        Public checkSum As String
        Public data As T
    End Class

    ''' <summary>
    ''' One fuel order as returned by the service. GetOrderCredit matches on productCode,
    ''' statusOrder and shopOrderCode; transType is translated on read, so app code 6 arrives as 21
    ''' and 7 as 22.
    ''' </summary>
    Public Class BritetorOrderFuel
        Public Property britetorId As String
        Public Property fuelOrderId As String
        Public Property licensePlate As String
        Public Property phoneNumber As String
        Public Property orderCode As String
        Public Property shopOrderCode As String
        Public Property shopTransAddress As String
        Public Property productCode As String
        Public Property productName As String
        Public Property totalAmountOrder As Long
        Public Property amount As Long
        Public Property quantityBuy As Double
        <JsonConverter(GetType(TransTypeCustomConverter))>
        Public Property transType As Integer
        Public Property point As Long
        Public Property customerType As Integer
        Public Property personalFullName As String
        Public Property personalBillAddress As String
        Public Property personalIdentify As String
        Public Property companyName As String
        Public Property companyBillAddress As String
        Public Property companyTax As String
        Public Property statusOrder As Integer
        Public Property shopName As String
        Public Property bankBin As String
        Public Property token As String
    End Class

    ''' <summary>
    ''' Payload for reporting a finished fuel order. paymentType is translated on write, so a local
    ''' 22 is sent as 7 and 19 as 1.
    ''' </summary>
    Public Class BritetorOrderFuelNotify
        Public Property requestId As String
        Public Property requestDate As String
        Public Property britetorId As String
        Public Property licensePlate As String
        Public Property phoneNumber As String
        Public Property orderCode As String
        Public Property storeCode As String
        Public Property storeName As String
        Public Property storeAddress As String
        Public Property productCode As String
        Public Property productName As String
        Public Property amount As Decimal
        Public Property quantityBuy As Double
        Public Property finishTime As String
        <JsonConverter(GetType(TransTypeCustomConverter))>
        Public Property paymentType As Integer
        Public Property pointSave As Long
        Public Property txnId As String
        Public Property billingLookupCode As String
    End Class

    ''' <summary>
    ''' Posts the request JSON and returns the order list on success. Any statusCode ending in "200"
    ''' succeeds. A non-empty other code becomes an exception "code: message", and an empty or
    ''' missing code becomes the "09" no-order message. All exceptions, including a null envelope
    ''' from an empty reply, are rethrown with only their message.
    ''' </summary>
    Private Function GetOrdersInShop(ByRef RS As ADODB.Recordset, ByRef url As String, ByRef json As Dictionary(Of String, Object), ByRef auth As String, ByRef TIMEOUT_TAXRIS As Integer, ByRef sbLog As System.Text.StringBuilder) As List(Of BritetorOrderFuel)
        ' A zero or negative timeout falls back to 4000, and because the parameter is ByRef the
        ' caller's variable is updated too.
        If TIMEOUT_TAXRIS <= 0 Then
            TIMEOUT_TAXRIS = 4000
        End If

        Dim reponse As String = ""
        Try
            sbLog.AppendLine("Call BRITETOR App GetOrdersInShop: " & url & " - Request Data: " & Newtonsoft.Json.JsonConvert.SerializeObject(json, Formatting.None))
            reponse = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, JsonConvert.SerializeObject(json), WebServiceUtility.AuthenticationSchemes.Bearer, auth, "application/json", TIMEOUT_TAXRIS)
            sbLog.AppendLine("Response BRITETOR App GetOrdersInShop: " & reponse)
            Dim response As ResponseBRITETORApp(Of List(Of BritetorOrderFuel)) = JsonConvert.DeserializeObject(Of ResponseBRITETORApp(Of List(Of BritetorOrderFuel)))(reponse)

            ' Right returns "" for a Nothing statusCode, which leads to the "09" branch instead of
            ' a null error.
            Select Case Right(response.statusCode, 3)
                Case "200"
                    Return response.data
                Case Else
                    If Not String.IsNullOrEmpty(response.statusCode) Then
                        Throw New Exception(response.statusCode & ": " & response.message)
                    End If
                    Throw New Exception("09: Không có đơn hàng.")
            End Select
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reports a finished fuel order and returns True only when the statusCode ends in "200". code
    ''' and msg are first set from the response, but any other status is thrown and caught. On
    ''' failure callers therefore always see code "99", with msg holding "statusCode: message" or
    ''' the exception text.
    ''' </summary>
    Public Function SendOrderFuelNotify(ByRef RS As ADODB.Recordset, britetorOrderFuelNotify As BritetorOrderFuelNotify, ByRef code As String, ByRef msg As String, ByRef sbLog As System.Text.StringBuilder) As Boolean
        Try
            sbLog.AppendLine(">> SEND ORDER FUEL NOTIFY BRITETOR APP!" & vbCrLf)

            ' 0. CHECKING...
            Dim britetorAppUrlSendOrderNotify As String = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY")

            ' 1. ID_CHECK_1: LẤY KHÓA BẢO MẬT
            Dim B64_AySyncBRITETORAppPublicKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'")
            Dim syncBRITETORAppPublicKey As String = BUtils.AyDeCompress(B64_AySyncBRITETORAppPublicKey)
            Dim B64_AySyncBRITETORAppPrivateKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'")
            Dim syncBRITETORAppPrivateKey As String = BUtils.AyDeCompress(B64_AySyncBRITETORAppPrivateKey)
            ' Missing keys are only logged here; the flow continues with whatever key text was
            ' loaded.
            If (String.IsNullOrWhiteSpace(syncBRITETORAppPublicKey) OrElse String.IsNullOrWhiteSpace(syncBRITETORAppPrivateKey)) Then
                sbLog.AppendLine("PublicKey hoặc PrivateKey không hợp lệ.")
            End If
            Dim Timeout_TaxRis As Integer
            ' Uses a separate parameter from the lookup's TIMEOUT_SYNC; unset or non-numeric
            ' values fall back to 5000.
            Integer.TryParse(ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_TIMEOUT"), Timeout_TaxRis)
            If Timeout_TaxRis <= 0 Then
                Timeout_TaxRis = 5000
            End If
            Dim errMsg As String = ""
            Dim tokenBritetorApp As String = GetToken_AppBritetor(RS, errMsg)

            Dim checkLater As New RSA(syncBRITETORAppPublicKey, RSA_PEM.PEM_TYPE.PUBLIC)
            ' JObject.FromObject honours the JsonConverter attribute, so paymentType in the sent
            ' JSON is already in the service's numbering, e.g. 21 becomes 6.
            Dim jBritetorOrderFuelNotify = JObject.FromObject(britetorOrderFuelNotify)
            ' BritetorOrderFuelNotify has no checkSum field, so the property read on the next line
            ' exists only because GenerateChecksum adds it. Its plain value is then replaced by
            ' the RSA-encoded form.
            SecurityUtility.GenerateChecksum(jBritetorOrderFuelNotify, "checkSum", "", " | ", True)
            Dim plainTextCheckSum As String = CStr(jBritetorOrderFuelNotify.Property("checkSum").Value)
            jBritetorOrderFuelNotify.Property("checkSum").Value = checkLater.Encode(plainTextCheckSum)

            Dim reponse As String
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            sbLog.AppendLine("SendOrderFuelNotify: " & britetorAppUrlSendOrderNotify & " - Request Data: " & Newtonsoft.Json.JsonConvert.SerializeObject(jBritetorOrderFuelNotify, Formatting.None))
            reponse = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, britetorAppUrlSendOrderNotify, JsonConvert.SerializeObject(jBritetorOrderFuelNotify), WebServiceUtility.AuthenticationSchemes.Bearer, tokenBritetorApp, "application/json", Timeout_TaxRis)
            sbLog.AppendLine("Response SendOrderFuelNotify: " & reponse)
            ' Here data is typed as a string. code and msg are copied before the status test so
            ' that a success also returns the service's code and message.
            Dim response As ResponseBRITETORApp(Of String) = JsonConvert.DeserializeObject(Of ResponseBRITETORApp(Of String))(reponse)
            code = response.statusCode
            msg = response.message

            Select Case Right(response.statusCode, 3)
                Case "200"
                    Return True
                Case Else
                    Throw New Exception(response.statusCode & ": " & response.message)
            End Select
        Catch ex As Exception
            code = "99"
            msg = ex.Message
            sbLog.Append(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Payment notification body; the JsonProperty names fix the lower-case field names. Title,
    ''' Sex, ProvinceIds, AgeFrom and AgeTo have defaults that are sent unless the caller overrides
    ''' them, and CheckSum is filled in by SendPaymentNotify.
    ''' </summary>
    Public Class PaymentNotify
        <JsonProperty("requestId")>
        Public Property RequestId As String
        <JsonProperty("requestDate")>
        Public Property RequestDate As String
        <JsonProperty("orgCode")>
        Public Property OrgCode As String
        <JsonProperty("title")>
        Public Property Title As String = "Thông báo thanh toán đơn hàng qua APP"
        <JsonProperty("content")>
        Public Property Content As String
        <JsonProperty("link")>
        Public Property Link As String
        <JsonProperty("customerType")>
        Public Property CustomerType As Integer
        <JsonProperty("sex")>
        Public Property Sex As Integer = 0
        <JsonProperty("provinceIds")>
        Public Property ProvinceIds As New List(Of String) From {"79"}
        <JsonProperty("ageFrom")>
        Public Property AgeFrom As Integer = 18
        <JsonProperty("ageTo")>
        Public Property AgeTo As Integer = 60
        <JsonProperty("britetorIds")>
        Public Property BritetorIds As List(Of String)
        <JsonProperty("checkSum")>
        Public Property CheckSum As String
    End Class

    ''' <summary>
    ''' Sends a payment notification. The reply is read as a bare object with code and message
    ''' rather than the shared envelope. A non-200 code returns False and keeps the service's own
    ''' code and message. Only exceptions, such as a reply missing either property, set code to
    ''' "99".
    ''' </summary>
    Public Function SendPaymentNotify(ByRef RS As ADODB.Recordset, paymentNotify As PaymentNotify, ByRef code As String, ByRef msg As String, ByRef sbLog As System.Text.StringBuilder) As Boolean
        Try
            sbLog.AppendLine(">> SEND PAYMENT NOTIFY BRITETOR APP!" & vbCrLf)

            ' 0. CHECKING...
            Dim britetorAppUrlSendPaymentNotify As String = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_URL_SEND_PAYMENT_NOTIFY")

            ' 1. ID_CHECK_1: LẤY KHÓA BẢO MẬT
            Dim B64_AySyncBRITETORAppPublicKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'")
            Dim syncBRITETORAppPublicKey As String = BUtils.AyDeCompress(B64_AySyncBRITETORAppPublicKey)
            Dim B64_AySyncBRITETORAppPrivateKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'")
            Dim syncBRITETORAppPrivateKey As String = BUtils.AyDeCompress(B64_AySyncBRITETORAppPrivateKey)
            If (String.IsNullOrWhiteSpace(syncBRITETORAppPublicKey) OrElse String.IsNullOrWhiteSpace(syncBRITETORAppPrivateKey)) Then
                sbLog.AppendLine("PublicKey hoặc PrivateKey không hợp lệ.")
            End If
            Dim Timeout_TaxRis As Integer
            Integer.TryParse(ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_TIMEOUT"), Timeout_TaxRis)
            If Timeout_TaxRis <= 0 Then
                Timeout_TaxRis = 5000
            End If
            Dim errMsg As String = ""
            Dim tokenBritetorApp As String = GetToken_AppBritetor(RS, errMsg)

            Dim checkLater As New RSA(syncBRITETORAppPublicKey, RSA_PEM.PEM_TYPE.PUBLIC)
            ' Checksum input is RequestId | RequestDate | OrgCode | Title | Content in lower-case
            ' hex; changing any of these fields after this line makes the sent checksum stale.
            Dim plainTextCheckSum As String = SecurityUtility.GenerateSHA256String(paymentNotify.RequestId & " | " & paymentNotify.RequestDate & " | " & paymentNotify.OrgCode & " | " & paymentNotify.Title & " | " & paymentNotify.Content).ToLower()
            paymentNotify.CheckSum = checkLater.Encode(plainTextCheckSum)

            Dim reponse As String
            sbLog.AppendLine("SendPaymentNotify: " & britetorAppUrlSendPaymentNotify & " - Request Data: " & Newtonsoft.Json.JsonConvert.SerializeObject(paymentNotify, Formatting.None))
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            reponse = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, britetorAppUrlSendPaymentNotify, JsonConvert.SerializeObject(paymentNotify), WebServiceUtility.AuthenticationSchemes.Bearer, tokenBritetorApp, "application/json", Timeout_TaxRis)
            sbLog.AppendLine("Response SendPaymentNotify: " & reponse)
            Dim response As JObject = JObject.Parse(reponse)
            code = CStr(response.Property("code").Value)
            msg = CStr(response.Property("message").Value)

            ' code is compared exactly with "200", unlike the suffix test used by the other two
            ' calls.
            If (code = "200") Then
                Return True
            End If
        Catch ex As Exception
            code = "99"
            msg = ex.Message
            sbLog.Append(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns "" for unknown codes, e.g. 8.
    ''' </summary>
    Private Function GetPaymentMethod(ByRef typ As Integer) As String
        If (paymentMethods.ContainsKey(typ)) Then
            Return paymentMethods(typ)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same lookup over productTypes; any code other than 1 or 2 gives "".
    ''' </summary>
    Private Function GetProductType(ByRef typ As Integer) As String
        If (productTypes.ContainsKey(typ)) Then
            Return productTypes(typ)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Converts the service's dd-MM-yyyy HH:mm:ss text to a dd/MM/yyyy date; blank input gives "",
    ''' and any other format makes ParseExact throw FormatException.
    ''' </summary>
    Public Function DateTimeSysStr(d As String) As String
        If (String.IsNullOrWhiteSpace(d)) Then
            Return ""
        End If

        Return DateTime.ParseExact(d, "dd-MM-yyyy HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo).ToString("dd/MM/yyyy")
    End Function

    ''' <summary>
    ''' Runs a query on the shared recordset and returns the first column of the first row, or ""
    ''' when there are no rows or the value is DBNull. The recordset is closed on both paths so the
    ''' next call can reopen it.
    ''' </summary>
    Public Function GetSQLVal(ByRef rs As ADODB.Recordset, qry As String) As String
        Dim sRet As String = ""
        Try
            rs.Open(localsetting.QryCheckRW(qry))
            If Not rs.EOF AndAlso Not IsDBNull(rs(0).Value) Then
                sRet = CStr(rs(0).Value)
            End If
            rs.Close()
        Catch ex As Exception
            ' On failure the result is not empty: it is the query text in debug mode or an HTML
            ' error marker, so a blank check alone does not detect a failed read. The catch reads
            ' HttpContext.Current.Session, so it expects to run within a web request.
            If rs IsNot Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            If HttpContext.Current.Session("debugmode") = "1" Then
                sRet = qry
            Else
                sRet = " <b>Error_GetSQL</b>"
            End If
        End Try

        Return sRet
    End Function

    ''' <summary>
    ''' Maps payment-type codes between the app's and the local numbering; it is applied through
    ''' JsonConverter attributes on transType and paymentType.
    ''' </summary>
    Public Class TransTypeCustomConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType = GetType(Integer)
        End Function

        ''' <summary>
        ''' On read, app codes 6 and 7 become 21 and 22 and every other value passes through
        ''' unchanged; a null token converts to 0.
        ''' </summary>
        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim transType As Integer = Convert.ToInt32(reader.Value)
            Select Case transType
                Case 6 'Tài khoản liên kết
                    Return 21
                Case 7 'Ví điện tử
                    Return 22
                Case Else
                    Return transType
            End Select
        End Function

        ''' <summary>
        ''' On write, 21 and 22 go back to 6 and 7, the point variants 19, 29, 39 and 49 collapse to
        ''' 1 to 4, and 8 and 9 also become 1. The mapping is not symmetric: a read 6 writes back as
        ''' 6, but a written 19 reads back as 1.
        ''' </summary>
        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Dim transTypeApp As Integer = Convert.ToInt32(value)
            Dim transTypeBOS As Integer
            Select Case transTypeApp
                Case 21 'Tài khoản liên kết
                    transTypeBOS = 6
                Case 22 'Ví điện tử
                    transTypeBOS = 7
                Case 8, 9, 19 'Tích điểm & tiền mặt (8: khách huỷ giao dịch)
                    transTypeBOS = 1
                Case 29 'Tích điểm & thẻ
                    transTypeBOS = 2
                Case 39 'Tích điểm và QR
                    transTypeBOS = 3
                Case 49 'Tích điểm và QR
                    transTypeBOS = 4
                Case Else
                    transTypeBOS = transTypeApp
            End Select

            writer.WriteValue(transTypeBOS)
        End Sub
    End Class
End Module

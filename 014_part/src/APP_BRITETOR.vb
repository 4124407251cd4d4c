' Talks to the Britetor app service for fuel orders in two ways: it looks up a customer's open
' order that a POS bill can settle, and it posts a notify record built from
' BritetorOrderFuelNotify. Both public calls follow the same path. They read endpoints and
' timeouts through readsysparam, load the RSA public key from MD.RPTTEMPS, and fetch an access
' token from the auth endpoint. They then encrypt a checksum with the key, POST JSON with TLS 1.2
' forced, and accept the reply only when its status code ends in 200. TransTypeCustomConverter
' remaps payment type codes on both order classes as they cross JSON, and every call appends a
' trace of its request and response to the caller's StringBuilder.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BOSG

Public Module APP_BRITETOR

    ''' <summary>
    ''' Lookup only; a code with no entry here, such as 8, makes GetPaymentMethod return an empty
    ''' string.
    ''' </summary>
    Private ReadOnly paymentMethods As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {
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
    ''' Two product kinds, keyed 1 and 2; GetProductType returns an empty string for any other key.
    ''' </summary>
    Private ReadOnly productTypes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {
        {1, "Sản phẩm mua"},
        {2, "Sản phẩm quà tặng/khuyến mãi"}
    }


    ''' <summary>
    ''' Finds one open fuel order for this customer and POS bill and hands it back through order.
    ''' Returns an empty string on success, or a not-found message when nothing matches. Returns the
    ''' key error when either stored key is blank, and the message of any exception raised along the
    ''' way (token, HTTP, JSON). Callers must treat any non-empty result as failure and not read
    ''' order then, since it is only assigned on a match.
    ''' </summary>
    Public Function GetOrderCredit(ByRef RS As ADODB.Recordset, comC As String, posC As String, britetorId As String, britetorIdType As String, phoneNumber As String, licensePlate As String, requestedProductCode As String, ByRef order As APP_BRITETOR.BritetorOrderFuel, ByRef sbLog As Text.StringBuilder) As String
        Dim errMsg As String = ""
        Try
            sbLog.AppendLine(">> GET CREDIT IN BRITETOR APP!" & vbNewLine)
            Dim BRITETOR_APP_URL_GET_ORDER_FUEL = readsysparam(RS, "BRITETOR_APP_URL_GET_ORDER_FUEL")

            ' Both keys are TEMPFILE rows in MD.RPTTEMPS passed through AyDeCompress; the public
            ' key encrypts the checksum below, and a blank value in either one stops the call at
            ' the next check.
            Dim BRITETOR_APP_ENC_PUBLIC_KEY As String = NorsavanBase.BUtils.AyDeCompress(GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'"))
            Dim BRITETOR_APP_ENC_PRIVATE_KEY As String = NorsavanBase.BUtils.AyDeCompress(GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'"))

            If String.IsNullOrWhiteSpace(BRITETOR_APP_ENC_PUBLIC_KEY) OrElse String.IsNullOrWhiteSpace(BRITETOR_APP_ENC_PRIVATE_KEY) Then
                errMsg = "PublicKey hoặc PrivateKey không hợp lệ."
                sbLog.AppendLine(errMsg)
                Return errMsg
            End If

            ' A missing or non-numeric TIMEOUT_SYNC leaves 0 here, which GetOrdersInShop replaces
            ' with 4000.
            Dim TIMEOUT_TAXRIS As Integer = 0
            Integer.TryParse(readsysparam(RS, "TIMEOUT_SYNC"), TIMEOUT_TAXRIS)
            Dim strToken As String = ""
            ' GetToken_AppBritetor throws on failure, and the Catch of this function turns that
            ' into the returned message.
            Dim tokenBRITETORApp As String = GetToken_AppBritetor(RS, strToken)

            ' chuẩn hóa biển số xe: bỏ ký tự cuối nếu là chữ cái
            licensePlate = APP_BRITETOR.CleanLicensePlate(licensePlate)
            ' chuẩn hóa mã khách hàng
            britetorId = britetorId.TrimStart("0"c)

            ' Prepare the data payload for the request
            Dim jsonDataObj As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            ' requestId is a fresh GUID on each call, and requestDate uses the same dd-MM-yyyy
            ' HH:mm:ss layout that DateTimeSysStr parses.
            jsonDataObj.Add("requestId", Guid.NewGuid.ToString())
            jsonDataObj.Add("requestDate", DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"))
            ' britetorId has already lost its leading zeros, e.g. "000123" is sent as "123".
            jsonDataObj.Add("britetorId", britetorId)
            jsonDataObj.Add("phoneNumber", phoneNumber)
            jsonDataObj.Add("licensePlate", licensePlate)

            ' Mã hóa RSA
            Dim RSA As New WebUtils.RSA(BRITETOR_APP_ENC_PUBLIC_KEY, WebUtils.RSA_PEM.PEM_TYPE.PUBLIC_KEY)
            ' Tạo chuỗi để kiểm tra checksum dựa theo Json
            Dim checkSumStr As String = WebUtils.SecurityUtility.GenerateSHA256String(jsonDataObj("requestId") & " | " & jsonDataObj("requestDate") & " | " & jsonDataObj("britetorId") & " | " & jsonDataObj("phoneNumber") & " | " & jsonDataObj("licensePlate")).ToLower()
            ' The checksum is SHA-256 over requestId, requestDate, britetorId, phoneNumber and
            ' licensePlate joined with " | ", lowercased, then encrypted with the public key. It
            ' is added last so it is not part of its own input, and any change to those five
            ' fields or their order must be mirrored in that string.
            jsonDataObj.Add("checkSum", RSA.Encode(checkSumStr))

            ' <Call BRITETOR APP>
            Dim listORDER As New List(Of APP_BRITETOR.BritetorOrderFuel)
            ' Throws on transport, parse or non-200 errors, which the Catch below returns as a
            ' message; TIMEOUT_TAXRIS is passed ByRef, so a 0 comes back as 4000.
            listORDER = GetOrdersInShop(RS, BRITETOR_APP_URL_GET_ORDER_FUEL, jsonDataObj, tokenBRITETORApp, TIMEOUT_TAXRIS, sbLog)
            ' Picks the first order for the requested product whose statusOrder is 0 and whose
            ' shopOrderCode is this POS bill or still empty. For example, with posC "B1", orders
            ' tagged "B2" are skipped while untagged ones qualify. If the reply carried no data
            ' list, this line throws and its message is returned.
            Dim orderCredit As APP_BRITETOR.BritetorOrderFuel = listORDER.FirstOrDefault(Function(o) (o.productCode = requestedProductCode AndAlso o.statusOrder = 0 AndAlso (o.shopOrderCode = posC OrElse String.IsNullOrEmpty(o.shopOrderCode))))

            If orderCredit IsNot Nothing Then
                order = orderCredit
            Else
                errMsg = "Không tìm thấy đơn hàng nào phù hợp với yêu cầu."
            End If


        Catch ex As Exception
            Return ex.Message
        End Try

        Return errMsg
    End Function

    ''' <summary>
    ''' Drops one trailing letter only: "51A12345B" becomes "51A12345", "51A12345" stays, and "ABC"
    ''' becomes "AB"; null, empty and whitespace-only input are returned unchanged.
    ''' </summary>
    Public Function CleanLicensePlate(plate As String) As String
        If String.IsNullOrWhiteSpace(plate) Then
            Return plate
        End If

        Dim lastChar As Char = plate(plate.Length - 1)
        If Char.IsLetter(lastChar) Then
            Return plate.Substring(0, plate.Length - 1)
        End If

        Return plate
    End Function

    ''' <summary>
    ''' Envelope shared by both endpoints; data is typed per call, a list of orders for the lookup
    ''' and a string for the notify, and callers test only the last three characters of statusCode.
    ''' </summary>
    Private Class ResponseBRITETORApp(Of T)
        ' Định nghĩa cấu trúc dữ liệu nhận được từ phản hồi
        Public responseId As String
        Public responseDate As String
        Public statusCode As String
        Public message As String
        Public checkSum As String
        Public data As T
    End Class

    '<Công khai lớp BritetorOrderFuel>
    Public Class BritetorOrderFuel
        ''' <summary>
        ''' Filled from the lookup reply's data array; GetOrderCredit filters on productCode,
        ''' statusOrder and shopOrderCode.
        ''' </summary>
        Public Property britetorId As String
        Public Property fuelOrderId As String ' Mã định danh đơn hàng xăng
        Public Property licensePlate As String
        Public Property phoneNumber As String
        Public Property orderCode As String 'Mã hóa đơn bán hàng theo dõi tại PTTB
        Public Property shopOrderCode As String 'Mã bill từ POS của chi nhánh
        Public Property shopTransAddress As String ' Mã số cửa hàng nơi đặt đơn hàng
        Public Property productCode As String
        Public Property productName As String
        Public Property totalAmountOrder As Long
        Public Property amount As Long
        Public Property quantityBuy As Double
        ''' <summary>
        ''' Codes 6 and 7 in the JSON arrive here as 21 and 22; other values pass through unchanged.
        ''' </summary>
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
    '</ Công khai lớp BritetorOrderFuel>

    '<Công khai lớp BritetorOrderFuelNotify>
    Public Class BritetorOrderFuelNotify
        ''' <summary>
        ''' Turned into a JObject in SendOrderFuelNotify, where a checkSum property is added before
        ''' sending.
        ''' </summary>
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
        Public Property amount As Decimal ' Số tiền thanh toán
        Public Property quantityBuy As Double ' Số lượng thực tế mua hàng
        Public Property finishTime As String
        ''' <summary>
        ''' Written to JSON with 21 and 22 turned back into 6 and 7.
        ''' </summary>
        <JsonConverter(GetType(TransTypeCustomConverter))>
        Public Property paymentType As Integer ' Phương thức thanh toán
        Public Property pointSave As Long
        Public Property txnId As String
        Public Property billingLookupCode As String
    End Class
    '</Công khai lớp BritetorOrderFuelNotify>

    '<Lớp chuyển đổi>

    Public Class TransTypeCustomConverter
        Inherits JsonConverter

        ''' <summary>
        ''' Claims only Integer targets; it is attached through attributes to transType and
        ''' paymentType.
        ''' </summary>
        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return (objectType = GetType(Integer))
        End Function

        ''' <summary>
        ''' Reads the raw token with Convert.ToInt32, so 6 gives 21, 7 gives 22 and 3 stays 3; a
        ''' JSON null becomes 0, and a non-numeric string throws.
        ''' </summary>
        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            ' Chuyển đổi giá trị từ JSON thành kiểu dữ liệu của chương trình
            Dim value As Integer = Convert.ToInt32(reader.Value)
            Select Case value
                Case 6
                    Return 21
                Case 7
                    Return 22
                Case Else
                    Return value
            End Select
        End Function

        ''' <summary>
        ''' Inverse of ReadJson for 21 and 22; any other value, including 6 and 7, is written as is.
        ''' </summary>
        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            ' Chuyển đổi giá trị từ kiểu dữ liệu của chương trình thành JSON
            Dim intValue As Integer = Convert.ToInt32(value)
            Dim newValue As Integer

            Select Case intValue
                Case 21
                    newValue = 6
                Case 22
                    newValue = 7
                Case Else
                    newValue = intValue
            End Select

            writer.WriteValue(newValue)
        End Sub
    End Class
    '</Lớp chuyển đổi>

    Private Function GetToken_AppBritetor(RS As ADODB.Recordset, ByRef errMsg As String) As String

        ' CẤU HÌNH HỆ THỐNG
        Dim BRITETOR_APP_SERVICE_URL_AUTH As String
        ' Builds a form-encoded login from four system parameters, posts it without an auth header
        ' and returns access_token from the JSON reply. An empty auth URL, a non-numeric
        ' BRITETOR_APP_TIMEOUT, a reply without access_token or an empty token all throw.
        BRITETOR_APP_SERVICE_URL_AUTH = readsysparam(RS, "BRITETOR_APP_SERVICE_URL_AUTH")
        If String.IsNullOrEmpty(BRITETOR_APP_SERVICE_URL_AUTH) Then
            Throw New Exception("<br>Thiếu thông tin BRITETOR_APP_SERVICE_URL_AUTH")
        End If

        Dim BRITETOR_APP_USR As String = readsysparam(RS, "BRITETOR_APP_USR")
        Dim BRITETOR_APP_PWD As String = readsysparam(RS, "BRITETOR_APP_PWD")
        Dim BRITETOR_APP_CLIENT_ID As String = readsysparam(RS, "BRITETOR_APP_CLIENT_ID")
        Dim BRITETOR_APP_GRANT_TYPE As String = readsysparam(RS, "BRITETOR_APP_GRANT_TYPE")

        Dim BRITETOR_APP_TIMEOUT As Integer = CInt(readsysparam(RS, "BRITETOR_APP_TIMEOUT"))

        ' Load access token
        Dim data As String = String.Format("client_id={0}&username={1}&password={2}&grant_type={3}", Net.WebUtility.UrlEncode(BRITETOR_APP_CLIENT_ID), Net.WebUtility.UrlEncode(BRITETOR_APP_USR), Net.WebUtility.UrlEncode(BRITETOR_APP_PWD), Net.WebUtility.UrlEncode(BRITETOR_APP_GRANT_TYPE))
        ' Each value is URL-encoded in the body above, so an & or = inside the password stays
        ' within its field. TLS 1.2 is set on the process-wide ServicePointManager, so it also
        ' applies to later requests made anywhere in the process.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim responseAuth As String = WebUtils.WebServiceUtility.WebServiceRequest(WebUtils.WebServiceUtility.WebRequestMethods.POST, BRITETOR_APP_SERVICE_URL_AUTH, data, WebUtils.WebServiceUtility.AuthenticationSchemes.NONE, "", "application/x-www-form-urlencoded", BRITETOR_APP_TIMEOUT, Nothing)
        Dim accessToken As String = ""
        Try
            ' Parse JSON response
            Dim responseJson As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(responseAuth)
            ' Property returns Nothing when the key is absent, which makes this line throw; the
            ' Catch rethrows the same exception.
            accessToken = CStr(responseJson.Property("access_token").Value)
            If String.IsNullOrEmpty(accessToken) Then
                Throw New Exception("<br>Lấy phiên đăng nhập thất bại.")
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return accessToken

    End Function

    Private Function GetOrdersInShop(ByRef RS As ADODB.Recordset, ByRef url As String, ByRef json As Dictionary(Of String, Object), ByRef auth As String, ByRef TIMEOUT_TAXRIS As Integer, ByRef sbLog As Text.StringBuilder) As List(Of BritetorOrderFuel)
        ' A non-positive timeout becomes 4000, and because the parameter is ByRef, the caller's
        ' variable changes too.
        If TIMEOUT_TAXRIS <= 0 Then
            TIMEOUT_TAXRIS = 4000
        End If

        Dim responseOrderFuel As String = ""
        Try
            ' The full request, including the encrypted checksum, is logged before sending.
            sbLog.AppendLine("Call BRITETOR App GetOrdersInShop: " & url & " - Request Data: " & JsonConvert.SerializeObject(json, Formatting.None))
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' The access token is passed as the credential for the BASIC scheme.
            responseOrderFuel = WebUtils.WebServiceUtility.WebServiceRequest(WebUtils.WebServiceUtility.WebRequestMethods.POST, url, JsonConvert.SerializeObject(json), WebUtils.WebServiceUtility.AuthenticationSchemes.BASIC, auth, "application/json", TIMEOUT_TAXRIS, Nothing)

            ' Process the response
            sbLog.AppendLine("Response BRITETOR App GetOrdersInShop: " & responseOrderFuel)

            Dim responseBritetorApp = JsonConvert.DeserializeObject(Of ResponseBRITETORApp(Of List(Of BritetorOrderFuel)))(responseOrderFuel)
            ' Only the last three characters decide success: "00200" and "200" pass, while "201"
            ' or a missing code throws with the full code and message.
            Dim statusCode As String = Right(responseBritetorApp.statusCode, 3)
            If statusCode = "200" Then
                ' Lấy mảng đơn hàng trong trường "data"
                Return responseBritetorApp.data
            Else
                ' Phân tích lỗi
                Throw New Exception($"{responseBritetorApp.statusCode}" & ": " & responseBritetorApp.message)
            End If

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception carrying only the original message, so
            ' callers see neither the original type nor its stack.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Posts the notify record and reports through code and msg; returns True only when the reply's
    ''' status ends in 200. On any failure, including a non-200 reply, code becomes "99" and msg the
    ''' exception message, overwriting the server values set just before. The message is also
    ''' appended to the log.
    ''' </summary>
    Public Function SendOrderFuelNotify(ByRef RS As ADODB.Recordset, britetorOrderFuelNotify As BritetorOrderFuelNotify, ByRef code As String, ByRef msg As String, ByRef sbLog As Text.StringBuilder) As Boolean
        Try
            sbLog.AppendLine(">> SEND ORDER FUEL NOTIFY BRITETOR APP!" & vbNewLine)

            ' CẤU HÌNH HỆ THỐNG
            Dim BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY As String = readsysparam(RS, "BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY")


            Dim BRITETOR_APP_ENC_PUBLIC_KEY As String = NorsavanBase.BUtils.AyDeCompress(GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'"))
            Dim BRITETOR_APP_ENC_PRIVATE_KEY As String = NorsavanBase.BUtils.AyDeCompress(GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'"))

            ' Here a blank key is only logged and the call goes on; what happens next depends on
            ' the RSA object built below.
            If String.IsNullOrWhiteSpace(BRITETOR_APP_ENC_PUBLIC_KEY) OrElse String.IsNullOrWhiteSpace(BRITETOR_APP_ENC_PRIVATE_KEY) Then
                sbLog.AppendLine("PublicKey hoặc PrivateKey không hợp lệ.")
            End If

            Dim BRITETOR_APP_SERVICE_TIMEOUT As Integer = 0
            Integer.TryParse(readsysparam(RS, "BRITETOR_APP_SERVICE_TIMEOUT"), BRITETOR_APP_SERVICE_TIMEOUT)

            ' A missing, non-numeric or non-positive value falls back to 5000.
            If BRITETOR_APP_SERVICE_TIMEOUT <= 0 Then
                BRITETOR_APP_SERVICE_TIMEOUT = 5000
            End If
            Dim strToken As String = ""
            Dim tokenBRITETORApp As String = GetToken_AppBritetor(RS, strToken)
            Dim RSA As New WebUtils.RSA(BRITETOR_APP_ENC_PUBLIC_KEY, WebUtils.RSA_PEM.PEM_TYPE.PUBLIC_KEY)

            ' Property names come from BritetorOrderFuelNotify, and paymentType passes through
            ' TransTypeCustomConverter here, so 21 is sent as 6.
            Dim britetorOrderObject As JObject = JObject.FromObject(britetorOrderFuelNotify)
            ' GenerateChecksum is called with key "checkSum" and separator " | "; the next line
            ' reads that property, so the call must leave a value there, which is then replaced by
            ' its RSA-encrypted form.
            Call WebUtils.SecurityUtility.GenerateChecksum(britetorOrderObject, "checkSum", "", " | ", True, False, False)
            ' Lấy giá trị checksum từ britetorOrderObject
            Dim checkSumValue As String = CStr(britetorOrderObject.Property("checkSum").Value)
            ' Thực hiện mã hóa checksum bằng RSA
            britetorOrderObject.Property("checkSum").Value = RSA.Encode(checkSumValue)

            ' <Call BRITETOR APP>
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' The logged body is the same JObject that is sent, with the encrypted checksum
            ' already in place.
            sbLog.AppendLine("SendOrderFuelNotify: " & BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY & " - Request Data: " & JsonConvert.SerializeObject(britetorOrderObject, Formatting.None))

            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim response As String = WebUtils.WebServiceUtility.WebServiceRequest(WebUtils.WebServiceUtility.WebRequestMethods.POST, BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY, JsonConvert.SerializeObject(britetorOrderObject), WebUtils.WebServiceUtility.AuthenticationSchemes.BASIC, tokenBRITETORApp, "application/json", BRITETOR_APP_SERVICE_TIMEOUT, Nothing)
            sbLog.AppendLine("Response SendOrderFuelNotify: " & response)

            ' data is read as a string and ignored; only statusCode and message are used.
            Dim responseBritetorApp = JsonConvert.DeserializeObject(Of ResponseBRITETORApp(Of String))(response)
            code = responseBritetorApp.statusCode
            msg = responseBritetorApp.message
            Dim statusCode As String = Right(responseBritetorApp.statusCode, 3)
            If statusCode = "200" Then
                Return True
            Else
                ' Phân tích lỗi
                Throw New Exception($"{responseBritetorApp.statusCode}" & ": " & responseBritetorApp.message)
            End If
        Catch ex As Exception
            ' "99" stands for any failure caught here, whatever code the server returned.
            code = "99"
            msg = ex.Message
            sbLog.Append(ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the label for a payment code or an empty string: 19 finds an entry, while 8 does
    ''' not.
    ''' </summary>
    Private Function GetPaymentMethod(ByRef typ As Integer) As String
        If paymentMethods.ContainsKey(typ) Then
            Return paymentMethods(typ)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same lookup over productTypes: 1 and 2 return labels, and anything else returns an empty
    ''' string.
    ''' </summary>
    Private Function GetProductType(ByRef typ As Integer) As String
        If productTypes.ContainsKey(typ) Then
            Return productTypes(typ)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Turns a timestamp in dd-MM-yyyy HH:mm:ss form into dd/MM/yyyy, dropping the time; blank
    ''' input gives an empty string, and any other layout makes ParseExact throw.
    ''' </summary>
    Function DateTimeSysStr(d As String) As String
        Dim dateFormat As String = "dd-MM-yyyy HH:mm:ss"

        If Not String.IsNullOrWhiteSpace(d) Then
            Dim dateTimeValue As DateTime
            dateTimeValue = DateTime.ParseExact(d, dateFormat, System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Return dateTimeValue.ToString("dd/MM/yyyy")
        End If

        Return ""
    End Function

End Module

' Looks up and reports fuel orders held by a remote app service over HTTPS. GetToken_AppBritetor
' gets a bearer token with a form-encoded POST. GetOrderCredit then signs a lookup request and
' picks one open order from GetOrdersInShop. SendOrderFuelNotify signs and posts a finished-order
' notice. Both signed calls read compressed RSA keys from MD.RPTTEMPS, take a SHA-256 hash of the
' request values joined by " | ", and send that hash RSA-encoded as checkSum. Replies are read
' into the ResponseBRITETORApp envelope and count as success when statusCode ends in "200".
' SQL-value, discount, date and code-label helpers sit beside them.
Imports WebUtility
Imports BosBase
Imports Newtonsoft.Json

Public Module APP_BRITETOR
    ''' <summary>
    ''' Label table read only by GetPaymentMethod. Keys 19, 29, 39 and 49 carry the labels of
    ''' methods 1 to 4 combined with points (key 9), so 29 reads as card plus points. A key not in
    ''' the table yields an empty string.
    ''' </summary>
    Dim paymentMethods As New Dictionary(Of Integer, String) From {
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
    ''' Label table read only by GetProductType. Any key other than 1 or 2 yields an empty string.
    ''' </summary>
    Dim productTypes As New Dictionary(Of Integer, String) From {
    {1, "Sản phẩm mua"},
    {2, "Sản phẩm quà tặng/khuyến mãi"}
}
    ''' <summary>
    ''' Returns "" on success, with order set to the first matching open order. Otherwise it returns
    ''' a message and leaves order as it was. Every exception, including HTTP, token and rewrapped
    ''' service errors, is caught here and handed back as its message text, so callers must test for
    ''' a non-empty return rather than catch.
    ''' </summary>
    Public Function GetOrderCredit(ByRef RS As ADODB.Recordset,
                                    comC As String,
                                    posC As String,
                                    britetorId As String,
                                    britetorIdType As String,
                                    phoneNumber As String,
                                    licensePlate As String,
                                    requestedProductCode As String,
                                   ByRef order As BritetorOrderFuel,
                                   ByRef sbLog As System.Text.StringBuilder) As String
        Dim britetorOrder As BritetorOrderFuel = Nothing
        Dim msg As String = ""
        Try
            sbLog.AppendLine(">> GET CREDIT IN BRITETOR APP!" & vbCrLf)
            Dim urlGetOrderFuel As String = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_URL_GET_ORDER_FUEL")

            ' Both keys are stored compressed and must be decompressed before use. The private key
            ' is only checked for presence here; only the public key is used to encode the
            ' checksum.
            Dim publicKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'")
            publicKey = BUtils.AyDeCompress(publicKey)
            Dim privateKey As String = GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'")
            privateKey = BUtils.AyDeCompress(privateKey)

            If String.IsNullOrWhiteSpace(publicKey) OrElse String.IsNullOrWhiteSpace(privateKey) Then
                msg = "PublicKey hoặc PrivateKey không hợp lệ."
                sbLog.AppendLine(msg)
                Return msg
            End If


            Dim TIMEOUT_TAXRIS As Int32
            ' A missing or non-numeric TIMEOUT_SYNC leaves the value at 0. GetOrdersInShop then
            ' replaces it with 4000.
            Int32.TryParse(ESC.readSysparamNotMdef(RS, "TIMEOUT_SYNC"), TIMEOUT_TAXRIS)

            Dim logMsgTokenCached As String = ""
            ' A new token is requested on every call, before the request is built. A missing auth
            ' URL or a reply without access_token throws, and the Catch below turns that into the
            ' returned message.
            Dim tokenCached As String = APP_BRITETOR.GetToken_AppBritetor(RS, logMsgTokenCached)
            ' The plate is cleaned before hashing, so the value sent and the value signed agree.
            ' For example, "30A1234B" becomes "30A1234".
            licensePlate = CleanLicensePlate(licensePlate)
            ' Leading zeros are dropped, so "000123" is sent as "123". An id made only of zeros
            ' becomes an empty string.
            Dim cleanBritetorId As String = britetorId.TrimStart("0"c)
            ' requestDate uses the same dd-MM-yyyy HH:mm:ss pattern that DateTimeSysStr expects. A
            ' new GUID gives each request its own requestId.
            Dim jsonToSend As New Dictionary(Of String, Object) From {
                {"requestId", Guid.NewGuid().ToString()},
                {"requestDate", DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss")},
                {"britetorId", cleanBritetorId},
                {"phoneNumber", phoneNumber},
                {"licensePlate", licensePlate}
            }
            Dim rsa As New RSA(publicKey, RSA_PEM.PEM_TYPE.RSA_PUBLIC_KEY)
            ' Hash input is the five values in this order joined by " | ", SHA-256, lower-cased.
            ' It must use the trimmed britetorId and cleaned plate actually sent, and run before
            ' checkSum is added.
            Dim hash As String = SecurityUtility.GenerateSHA256String((jsonToSend("requestId") & " | " &
                                                                            jsonToSend("requestDate") & " | " &
                                                                            jsonToSend("britetorId") & " | " &
                                                                            jsonToSend("phoneNumber") & " | " &
                                                                            jsonToSend("licensePlate"))).ToLower()
            ' The lower-case hex hash is RSA-encoded with the public key and only then added as
            ' checkSum. checkSum is therefore never part of its own hash input.
            jsonToSend.Add("checkSum", rsa.Encode(hash))

            Dim liOrder As New List(Of BritetorOrderFuel)

            ' An order is picked only if its product code equals requestedProductCode and
            ' statusOrder is 0. Its shopOrderCode must also equal posC or be empty. When several
            ' orders qualify, the first one in the service's list wins.
            britetorOrder = GetOrdersInShop(RS, urlGetOrderFuel, jsonToSend, tokenCached, TIMEOUT_TAXRIS, sbLog).FirstOrDefault(Function(o) o.productCode = requestedProductCode AndAlso o.statusOrder = 0 AndAlso (o.shopOrderCode = posC OrElse String.IsNullOrEmpty(o.shopOrderCode)))

            If britetorOrder IsNot Nothing Then
                order = britetorOrder
            Else
                msg = "Không tìm thấy đơn hàng nào phù hợp với yêu cầu."
                Return msg
            End If
        Catch ex As Exception
            Return ex.Message
        End Try

        Return ""
    End Function
    ''' <summary>
    ''' Removes at most one trailing letter. "30A1234AB" becomes "30A1234A", and a plate ending in a
    ''' digit is returned unchanged. Null or whitespace input is returned as it came.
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
    ''' Field names match the JSON keys of every BRITETOR App response; data holds the call-specific
    ''' payload.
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
    ''' Missing settings are sent as empty values, except the auth URL, which throws at once. The
    ''' token is returned as a string; a reply without a usable access_token raises an exception
    ''' instead of returning "". errMsg is never assigned.
    ''' </summary>
    Private Function GetToken_AppBritetor(RS As ADODB.Recordset, ByRef errMsg As String) As String
        Dim urlAuth As String = WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_URL_AUTH")

        If String.IsNullOrEmpty(urlAuth) Then
            Throw New Exception("<br>Thiếu thông tin BRITETOR_APP_SERVICE_URL_AUTH")
        End If

        Dim USR As String = WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_USR")
        Dim PWD As String = WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_PWD")
        Dim clientID As String = WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_CLIENT_ID")
        Dim grantType As String = WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_GRANT_TYPE")
        ' CInt throws if BRITETOR_APP_TIMEOUT is empty or not numeric.
        Dim TIMEOUT As Int32 = CInt(WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_TIMEOUT"))
        ' Each value is URI-escaped, so a password such as "a&b" is sent as "a%26b" and cannot
        ' split the form into extra fields. If(x, "") turns a Nothing setting into an empty field.
        Dim DataPost As String = $"client_id={System.Uri.EscapeDataString(If(clientID, ""))}&username={System.Uri.EscapeDataString(If(USR, ""))}&password={System.Uri.EscapeDataString(If(PWD, ""))}&grant_type={System.Uri.EscapeDataString(If(grantType, ""))}"


        ' ServicePointManager is process-wide, so this setting also applies to every later request
        ' from the same application domain.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim JStr As String = WebUtility.WebServiceUtility.WebServiceRequest(WebUtility.WebServiceUtility.WebRequestMethods.POST, urlAuth, DataPost, WebUtility.WebServiceUtility.AuthenticationSchemes.None, "", "application/x-www-form-urlencoded", TIMEOUT)

        ' Phân tích JSON bằng JObject
        Dim result As String = ""
        Try
            ' Takes only the access_token property of the reply. Any other fields, such as an
            ' expiry, are ignored.
            result = CType(Json.Linq.JObject.Parse(JStr).Property("access_token").Value, String)
            If String.IsNullOrEmpty(result) Then
                Throw New Exception("<br>Lấy phiên đăng nhập thất bại.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' All parameters are ByRef, so the 4000 default written below also changes the caller's
    ''' timeout variable. The request and the raw reply are both logged. Any failure is rethrown as
    ''' a new exception that keeps only the original message, and GetOrderCredit returns that
    ''' message.
    ''' </summary>
    Private Function GetOrdersInShop(ByRef RS As ADODB.Recordset,
                                     ByRef url As String,
                                     ByRef json As Dictionary(Of String, Object),
                                     ByRef auth As String,
                                     ByRef TIMEOUT_TAXRIS As Int32,
                                     ByRef sbLog As System.Text.StringBuilder) As List(Of BritetorOrderFuel)
        If TIMEOUT_TAXRIS <= 0 Then
            TIMEOUT_TAXRIS = 4000
        End If
        Dim retJson As String = ""
        Try
            sbLog.AppendLine("Call BRITETOR App GetOrdersInShop: " & url & " - Request Data: " & JsonConvert.SerializeObject(json, Formatting.None))
            retJson = WebUtility.WebServiceUtility.WebServiceRequest(WebUtility.WebServiceUtility.WebRequestMethods.POST,
                                                                 url,
                                                                 JsonConvert.SerializeObject(json),
                                                                 WebUtility.WebServiceUtility.AuthenticationSchemes.Bearer,
                                                                 auth,
                                                                 "application/json",
                                                                 TIMEOUT_TAXRIS)
            sbLog.AppendLine("Response BRITETOR App GetOrdersInShop: " & retJson)

            Dim response As ResponseBRITETORApp(Of List(Of BritetorOrderFuel)) = JsonConvert.DeserializeObject(Of ResponseBRITETORApp(Of List(Of BritetorOrderFuel)))(retJson)

            ' Only the last three characters are compared, so "200" and a prefixed code such as
            ' "BR200" both count as success.
            Dim statusCode As String = Microsoft.VisualBasic.Right(response.statusCode, 3)
            If statusCode = "200" Then

                Return response.data
            Else
                ' Carries the full status code and the service message, for example "404: not
                ' found", up to GetOrderCredit.
                Throw New Exception(response.statusCode & ": " & response.message)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when statusCode ends in "200"; code and msg then hold the service's own
    ''' values. A non-200 reply is thrown into the Catch, so code becomes "99" and msg carries
    ''' "statusCode: message". Transport and parse errors end the same way.
    ''' </summary>
    Public Function SendOrderFuelNotify(ByRef RS As ADODB.Recordset,
                                        britetorOrderFuelNotify As BritetorOrderFuelNotify,
                                        ByRef code As String,
                                        ByRef msg As String,
                                        ByRef sbLog As System.Text.StringBuilder) As Boolean
        Try
            sbLog.AppendLine(">> SEND ORDER FUEL NOTIFY BRITETOR APP!" & vbCrLf)
            Dim urlOrderNotify As String = ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY")

            Dim publicKey As String = BusinessIntegrations.APP_BRITETOR.GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPublicKey'")
            publicKey = BUtils.AyDeCompress(publicKey)
            Dim privateKey As String = BusinessIntegrations.APP_BRITETOR.GetSQLVal(RS, "SELECT TEMPFILE FROM MD.RPTTEMPS WHERE C = 'SyncBRITETORAppPrivateKey'")
            privateKey = BUtils.AyDeCompress(privateKey)
            ' Unlike GetOrderCredit, a blank key is only logged here, and the method goes on to
            ' build and send the request.
            If String.IsNullOrWhiteSpace(publicKey) OrElse String.IsNullOrWhiteSpace(privateKey) Then
                sbLog.AppendLine("PublicKey hoặc PrivateKey không hợp lệ.")
            End If

            Dim TIMEOUT As Int32
            Int32.TryParse(WebUtility.ESC.readSysparamNotMdef(RS, "BRITETOR_APP_SERVICE_TIMEOUT"), TIMEOUT)
            ' A missing, non-numeric or non-positive setting falls back to 5000.
            If TIMEOUT <= 0 Then TIMEOUT = 5000

            Dim logMsgTokenCached As String = ""
            Dim tokenCached As String = BusinessIntegrations.APP_BRITETOR.GetToken_AppBritetor(RS, logMsgTokenCached)


            Dim rsa As New RSA(publicKey, RSA_PEM.PEM_TYPE.RSA_PUBLIC_KEY)
            ' FromObject applies the JsonConverter attribute, so a paymentType of 21 in the object
            ' appears as 6 in the JSON. That converted value is what gets hashed and sent.
            Dim jsonToSend As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.FromObject(britetorOrderFuelNotify)
            Dim checksumField As String = "checkSum"
            Dim checksumResult As String = ""
            WebUtility.SecurityUtility.GenerateChecksum(jsonToSend, checksumField, checksumResult, " | ", True)
            ' The hash is read back from the checkSum property, where GenerateChecksum put it. It
            ' is then replaced in place by its RSA-encoded form, so only the encoded value is
            ' sent.
            Dim hash As String = CType(jsonToSend.Property("checkSum").Value, String)
            jsonToSend.Property("checkSum").Value = rsa.Encode(hash)

            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            sbLog.AppendLine($"SendOrderFuelNotify: {urlOrderNotify} - Request Data: " & JsonConvert.SerializeObject(jsonToSend, Formatting.None))
            Dim result As String = WebUtility.WebServiceUtility.WebServiceRequest(WebUtility.WebServiceUtility.WebRequestMethods.POST, urlOrderNotify, JsonConvert.SerializeObject(jsonToSend), WebUtility.WebServiceUtility.AuthenticationSchemes.Bearer, tokenCached, "application/json", TIMEOUT)
            sbLog.AppendLine($"Response SendOrderFuelNotify: " & result)

            ' Here the envelope's data is typed as a plain string, because no order list is
            ' expected back.
            Dim response As ResponseBRITETORApp(Of String) = JsonConvert.DeserializeObject(Of ResponseBRITETORApp(Of String))(result)

            code = response.statusCode
            msg = response.message
            Dim statusCode As String = Microsoft.VisualBasic.Right(response.statusCode, 3)
            If statusCode = "200" Then
                Return True
            Else
                Throw New Exception($"{response.statusCode}: {response.message}")
            End If
        Catch ex As Exception
            code = "99"
            msg = ex.Message
            sbLog.Append(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' lấy phương thức thanh toán
    ''' </summary>
    Private Function GetPaymentMethod(ByRef typ As Integer) As String
        If paymentMethods.ContainsKey(typ) Then
            Return paymentMethods(typ)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' lấy loại sản phẩm
    ''' </summary>
    Private Function GetProductType(ByRef typ As Integer) As String
        If productTypes.ContainsKey(typ) Then
            Return productTypes(typ)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' trả về định dạng ngày tháng năm dd/MM/YYYY (mặc định của hê thống)
    ''' </summary>
    Public Function DateTimeSysStr(ByVal d As String) As String
        If String.IsNullOrWhiteSpace(d) Then Return ""
        Return DateTime.ParseExact(d, "dd-MM-yyyy HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo).ToString("dd/MM/yyyy")
    End Function
    ''' <summary>
    ''' lấy string dựa vào câu lệnh sql - truyền vào có thể là string json hoặc xml-text
    ''' </summary>
    Public Function GetSQLVal(ByRef rs As ADODB.Recordset, ByVal qry As String) As String
        Dim s As String = ""
        Try
            rs.Open(JALBEZA.localsetting.QryCheckRW(qry))
            If Not rs.EOF Then
                If Not IsDBNull(rs(0).Value) Then s = CStr(rs(0).Value)
            End If
            rs.Close()
        Catch ex As Exception
            If rs IsNot Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            If System.Web.HttpContext.Current.Session("debugmode") = "1" Then
                s = qry
            Else
                s = " <b>Error_GetSQL</b>"
            End If
        End Try
        Return s
    End Function
    ''' <summary>
    ''' Returns 0 when tranType is not a whole number, when no discount row matches, or when the
    ''' query fails, because errors are swallowed. A row matches when startTime falls between
    ''' EffDate and ExpDate, the product and pay method match, and the trigger value lies between
    ''' MinVal and MaxVal. Only the first row's value is used.
    ''' </summary>
    Public Function getChietKhau(ByRef rs As ADODB.Recordset, startTime As Long, productID As Long, price As Decimal, qty As Decimal, amt As Decimal, tranType As String) As Decimal
        Dim discount As Decimal = 0
        Dim payMethod As Long
        If Not Long.TryParse(tranType, payMethod) Then
            Return discount
        End If
        ' Values are formatted with InvariantCulture, so decimals always use a dot in the SQL. For
        ' example, with price 25000 and DiscountValue 2 on a non-type-1 row, the result is
        ' ROUND(25000 * 2 / 100, 0) = 500. DiscountTriggers 1 tests qty against the range, and any
        ' other trigger tests amt.
        Dim sqlDiscount As String =
    "SELECT " &
        "CASE " &
            "WHEN PD.DiscountType = 1 THEN PD.DiscountValue " &
            "ELSE ROUND((" & price.ToString(System.Globalization.CultureInfo.InvariantCulture) & " * PD.DiscountValue) / 100, 0) " &
        "END AS DiscountValue, " &
        "PD.DiscountTriggers, PD.DiscountType, DE.C AS DiscountEventCode, " &
        "DE.N AS DiscountEventName, PD.CalcMethod " &
		"FROM MD.DiscountEvent DE " &
		"INNER JOIN MD.ProductDiscount PD ON DE.I = PD.DiscountEvent" &
		" WHERE DE.Target = 2 AND DE.Status = 1 AND PD.Status = 1 AND " & startTime & " BETWEEN DE.EffDate AND DE.ExpDate" &
			" AND PD.P = " & productID & " AND PD.PayMethod = " & payMethod &
			" AND (CASE PD.DiscountTriggers WHEN 1 THEN " & qty.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ELSE " & amt.ToString(System.Globalization.CultureInfo.InvariantCulture) & " END) BETWEEN MinVal AND MaxVal"

        Try
            rs.Open(sqlDiscount)
            If Not rs.EOF Then
                discount = CDec(rs.Fields("DiscountValue").Value)
            End If
            rs.Close()
        Catch ex As Exception

        End Try

        Return discount
    End Function

    ''' <summary>
    ''' Filled from the data list of the GetOrdersInShop reply. GetOrderCredit selects among these
    ''' by productCode, statusOrder and shopOrderCode.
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
        Public Property totalAmountOrder As Int64
        Public Property amount As Int64
        Public Property quantityBuy As Double
        ''' <summary>
        ''' An incoming JSON transType of 6 or 7 is stored as 21 or 22. Every other value is kept as
        ''' it is.
        ''' </summary>
        <JsonConverter(GetType(TransTypeCustomConverter))>
        Public Property transType As Int32
        Public Property point As Int64
        Public Property customerType As Int32
        Public Property personalFullName As String
        Public Property personalBillAddress As String
        Public Property personalIdentify As String
        Public Property companyName As String
        Public Property companyBillAddress As String
        Public Property companyTax As String
        Public Property statusOrder As Int32
        Public Property shopName As String
        Public Property bankBin As String
        Public Property token As String
    End Class

    ''' <summary>
    ''' Turned into JSON through JObject.FromObject, and every property is part of the checksum
    ''' input. Changing, adding or renaming a property therefore changes the signed request.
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
        ''' <summary>
        ''' An internal 21 or 22 is written out as 6 or 7.
        ''' </summary>
        <JsonConverter(GetType(TransTypeCustomConverter))>
        Public Property paymentType As Int32
        Public Property pointSave As Int64
        Public Property txnId As String
        Public Property billingLookupCode As String
    End Class

    ''' <summary>
    ''' Takes effect only where the attribute is placed on a property. The two directions do not
    ''' undo each other for every value: reading 21 keeps 21, but writing 21 gives 6, so both
    ''' internal 6 and 21 serialize as 6.
    ''' </summary>
    Public Class TransTypeCustomConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType = GetType(Integer)
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            ' Convert.ToInt32 also accepts a numeric string such as "6". A JSON null reads as 0.
            Dim val As Integer = Convert.ToInt32(reader.Value)
            Select Case val
                Case 6
                    Return 21
                Case 7
                    Return 22
                Case Else
                    Return val
            End Select
        End Function

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Dim val As Integer = Convert.ToInt32(value)
            Dim out As Integer
            Select Case val
                Case 21
                    out = 6
                Case 22
                    out = 7
                Case Else
                    out = val
            End Select
            writer.WriteValue(out)
        End Sub
    End Class
End Module

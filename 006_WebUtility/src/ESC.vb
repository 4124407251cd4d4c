' Sends sales transactions and credit checks from a web application to two remote services, ESC
' and Portal, and reports each outcome to the caller through ByRef flags, codes and messages. ESC
' calls post form-encoded text and read a reply marked with "$OK:" or "$ERR". PutESC first obtains
' a value from ESC, then ESC_SendT reads a transaction batch from the database, flattens its lines
' into one parameter and posts it. Portal calls send JSON with a bearer token that GetTokenPortal
' fetches first, and that call also sets the timeout used by later requests. URLs, credentials and
' timeouts come from MD.sysparams through readSysParamOrCached, which can hold them in the ASP.NET
' session, and failure messages built here usually begin with "@;".
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text


Public Module ESC
    ''' <summary>
    ''' Number of numbered item columns, i1 to i10, that ESC_SendT selects and sends for each
    ''' transaction line.
    ''' </summary>
    Private Const c_MaxTR_i = 10
    ''' <summary>
    ''' Transaction code for which ESC_SendT adds no OrderI or CreditI to the request; code "411"
    ''' takes its own lookup instead.
    ''' </summary>
    Private Const c_TCode_E423 = "E423"

    ' ================== ESC Utility

    Private Function ESC_FuncClient(ByRef url As String, ByRef params As String, ByRef TimeOut_ms As Integer) As String
        ' Posts params as a UTF-8 form body to url and returns the whole reply as text, waiting at
        ' most TimeOut_ms milliseconds. Network failures and non-success HTTP statuses come out of
        ' GetResponse as exceptions, which every caller here catches.
        Dim request As WebRequest = WebRequest.Create(url)
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(params)

        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must be the byte count rather than the character count, because UTF-8 can
        ' use several bytes for one character.
        request.ContentLength = byteArray.Length
        request.Timeout = TimeOut_ms
        ' This Using closes the request stream before GetResponse is called, which HttpWebRequest
        ' needs before it reads the reply.
        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using
        Using response As WebResponse = request.GetResponse()
            Using reader As New StreamReader(response.GetResponseStream())
                ESC_FuncClient = reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the MD5 digest of the UTF-8 bytes of str as 32 lowercase hex characters, two per
    ''' byte through the "x2" format; PutESC uses it for the TKSK value.
    ''' </summary>
    Private Function Md5HashGen(ByVal str As String) As String
        Dim bytB = System.Security.Cryptography.MD5.Create.ComputeHash(System.Text.Encoding.UTF8.GetBytes(str))
        Dim sOutput As New System.Text.StringBuilder()
        For i As Integer = 0 To bytB.Length - 1
            sOutput.Append(bytB(i).ToString("x2"))
        Next
        Md5HashGen = sOutput.ToString()
        sOutput = Nothing
    End Function

    ''' <summary>
    ''' Returns the text between retToken and the next "$" after it, and puts whatever follows that
    ''' "$" into retMsg with tabs turned into spaces, CRLF pairs removed and the ends trimmed. For r
    ''' = "$ERR101$Bad input" the token is at 1 and the next "$" at 8, so the result is Mid(r, 5, 3)
    ''' = "101" and retMsg is Right(r, 9) = "Bad input".
    ''' </summary>
    Private Function ERR_ResultParse(ByRef r As String, ByRef retToken As String, ByRef retMsg As String) As String

        Dim i_FindToken As String = InStr(r, retToken)
        Dim i_FindEndToken As String = InStr(i_FindToken + Len(retToken), r, "$", CompareMethod.Text)
        ' If no "$" follows the token, InStr gives 0, the length becomes negative and Mid throws;
        ' ESC_FuncParse catches that as a failed call.
        ERR_ResultParse = Mid(r, i_FindToken + Len(retToken), i_FindEndToken - i_FindToken - Len(retToken))
        ' A "$" as the last character leaves nothing after it, so retMsg becomes empty.
        If Len(r) > i_FindEndToken Then
            retMsg = Right(r, Len(r) - i_FindEndToken)
            retMsg = Replace(retMsg, vbTab, " ")
            retMsg = Replace(retMsg, vbCrLf, "")
            retMsg = Trim(retMsg)
        Else
            retMsg = ""
        End If
    End Function

    ''' <summary>
    ''' Takes the error code that follows "$ERR" and the message that follows the next "$".
    ''' </summary>
    Private Function ESC_ERRParse(ByRef r As String, ByRef errMsg As String) As String
        ESC_ERRParse = ERR_ResultParse(r, "$ERR", errMsg)
    End Function

    ''' <summary>
    ''' Takes the payload after "$OK:"; the literal "" goes to the ByRef message as a temporary, so
    ''' the trailing text is dropped.
    ''' </summary>
    Private Function ESC_OKParse(ByVal r As String) As String
        ESC_OKParse = ERR_ResultParse(r, "$OK:", "")
    End Function

    ''' <summary>
    ''' Calls ESC and splits the reply: a reply that contains "$ERR" anywhere sets isError, ErrCode
    ''' and errMsg, and any other reply fills retResult with the "$OK:" payload. An exception from
    ''' the call or from parsing sets isError with code "408" and the full exception text. isError
    ''' is only ever set to True here, so the caller must pass it in as False.
    ''' </summary>
    Public Sub ESC_FuncParse(ByRef url As String, ByRef TOut As Integer, ByRef Params As String, ByRef isError As Boolean, ByRef ErrCode As String, ByRef errMsg As String, ByRef retResult As String)
        Dim r As String
        Try
            r = ESC_FuncClient(url, Params, TOut)
            ' InStr returns a position, and VB treats any nonzero position as True.
            If InStr(r, "$ERR") Then
                isError = True
                ErrCode = ESC_ERRParse(r, errMsg)
            Else
                retResult = ESC_OKParse(r)
            End If
        Catch ex As Exception
            isError = True
            ErrCode = "408" 'HttpStatusCode.RequestTimeout
            errMsg = ex.ToString()
        End Try
    End Sub

    ''' <summary>
    ''' Reads every line of batch Batch with ET=1 from table TrTab, joins them into the TranLines
    ''' parameter, may add contract fields, and posts StdParams plus that text to ESC. An empty
    ''' batch returns without any call and leaves the error outputs as they were. RS must be closed
    ''' on entry; every path that does not throw closes it again.
    ''' </summary>
    Sub ESC_SendT(ByRef RS As ADODB.Recordset, ByRef TrTab As String, ByRef url As String, ByRef TOut As Integer, ByRef StdParams As String,
                              ByRef OpType As String, ByRef Is_GLStyle As Boolean, ByRef Batch As Long,
                              ByRef isError As Boolean, ByRef ErrCode As String, ByRef errMsg As String, ByRef debugParams As String)
        ' The arrays start with room for 200 lines at indices 1 to 200 and grow as needed. Index 0 is unused.
        Dim ar_Cust(c_MaxTR_i * 20) As String, ar_CArea(c_MaxTR_i * 20) As String, dstID As String, D As String, T As String, MID As String, strIL As String
        Dim i As Integer, r As String, sqlstr As String, CountTR_i As Integer, sEdi_I As String

        strIL = ""
        CountTR_i = 0
        sEdi_I = ""

        ' Builds the column list "i1,i2,...,i10," that both queries place before Amt.
        For i = 1 To c_MaxTR_i
            strIL = strIL & "i" & i & ","
        Next

        ' 2019-12-17: lấy KH theo thực tế dùng dạng Chiết khấu. Dù trong hợp đồng chon Chiết khấu cũng thế

        If Is_GLStyle Then
            ' GL style takes two sets of rows: outgoing lines (Dir=-1) use the source class and
            ' srcID as customer, incoming lines (Dir=1) use the water class and waterID. Both use
            ' an inner join, so a line whose class has no CreditArea row is left out, and UNION
            ' also drops rows that come out identical.
            RS.Open("Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,srcID As Cust," & strIL & "Amt,DispAmt,dstId From " & TrTab & " TR " _
                  & "Inner Join MD.CreditArea On SrcClass=CreditArea.CAcct Where B=" & Batch & " And ET=1 And Dir=-1 " _
                  & "UNION " _
                  & "Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,waterID As Cust," & strIL & "Amt,DispAmt,dstId From " & TrTab & " TR " _
                  & "Inner Join MD.CreditArea On WaterClass=CreditArea.CAcct Where B=" & Batch & " And ET=1 And Dir=1")
        Else
            ' Other types take each line once with SrcID as customer; the left join keeps lines
            ' that have no credit area, whose CArea is then Null, and waterID is read as a column
            ' of its own.
            RS.Open("Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,SrcID As Cust,CreditArea.I As CArea, waterID," & strIL & "Amt,DispAmt,dstId From " & TrTab & " TR " _
                  & "LEFT Join MD.CreditArea On SrcClass=CreditArea.CAcct Where B=" & Batch & " And ET=1")
        End If

        ' No lines: RS is closed and the sub returns without calling ESC.
        If RS.EOF Then
            RS.Close()
            Exit Sub
        End If
        ' Header values come from the first row only: dstID and D feed the contract lookup, T
        ' picks the branch below, and TT, N, SysV and SysD go into the header fields.
        dstID = RS.Fields("dstID").Value
        D = RS.Fields("D").Value
        T = RS.Fields("T").Value
        ' MID collects the request text; it ends in "TranLines=" so the loop can append the lines
        ' directly after it.
        MID = "&OPNAME=T&OPTYPE=" & OpType
        MID = MID & "&TranB=" & Batch & "&TranD=" & System.Web.HttpUtility.UrlEncode(D) & "&TCode=" & System.Web.HttpUtility.UrlEncode(T) & "&TranTT=" & System.Web.HttpUtility.UrlEncode("" & RS.Fields("TT").Value) _
                 & "&TranN=" & System.Web.HttpUtility.UrlEncode("" & RS.Fields("N").Value) & "&SysV=" & System.Web.HttpUtility.UrlEncode("" & RS.Fields("SysV").Value) & "&SysD=" & System.Web.HttpUtility.UrlEncode("" & RS.Fields("SysD").Value) & "&TranLines="

        While Not RS.EOF
            ' i5 is read on every row, so after the loop sEdi_I holds the value from the last row,
            ' which the 411 branch below uses.
            sEdi_I = CStr(IIf(IsDBNull(RS.Fields("i5").Value), "", RS.Fields("i5").Value.ToString))
            CountTR_i = CountTR_i + 1
            If CountTR_i > UBound(ar_Cust) Then ReDim Preserve ar_Cust(CountTR_i * 2), ar_CArea(CountTR_i * 2)
            ar_Cust(CountTR_i) = RS.Fields("Cust").Value
            ar_CArea(CountTR_i) = IIf(IsDBNull(RS.Fields("CArea").Value), "", RS.Fields("CArea").Value)

            ' Each line becomes I;Cust;CArea;RefI;waterID;i1;...;i10;Amt;DispAmt followed by "||".
            ' For I=7, Cust=C1, empty CArea, RefI=0, waterID=W2, all i columns empty and
            ' Amt=DispAmt=100 this gives "7;C1;;0;W2;;;;;;;;;;;100;100||". In GL style the waterID
            ' slot stays empty, so field positions match in both styles.
            MID = MID & RS.Fields("I").Value & ";" & ar_Cust(CountTR_i) & ";" & ar_CArea(CountTR_i) & ";" & RS.Fields("RefI").Value & ";"
            If Not Is_GLStyle Then
                MID = MID & RS.Fields("waterID").Value 'Trường hợp water (chuyển nhượng LPG thì ko cần)
            End If
            MID = MID & ";"

            For i = 1 To c_MaxTR_i
                MID = MID & RS.Fields("I" & i).Value & ";"
            Next
            MID = MID & RS.Fields("Amt").Value & ";" & RS.Fields("DispAmt").Value & "||"

            RS.MoveNext()
        End While
        RS.Close()
        ' Drops the final "||" so separators stand only between lines; there is at least one line
        ' here because the empty case returned earlier.
        MID = Left(MID, Len(MID) - 2)

        ' Non-GL batches with codes other than E423 and 411 need the customer's contract; 411
        ' looks it up by the i5 value instead. E423, GL style without 411, and 411 with an empty
        ' i5 add nothing to the request.
        If T <> c_TCode_E423 And T <> "411" Then
            If Not Is_GLStyle Then
                ' The contract is matched on the first line's customer and credit area, the
                ' destination dstID and a validity range around D; only the first matching row is
                ' used.
                RS.Open("Select I As OrderI, CreditI, AR_ClearMode From v_Cust2POS Cust2POS Where DateFrom<=" & D & " And DateTo+86399>=" & D & " And Cust2POS.Role=" & ar_CArea(1) & " And Cust2POS.POS=" & dstID & " And Cust='" & Replace(ar_Cust(1), "'", "''") & "'")
                If Not RS.EOF Then
                    MID = MID & "&OrderI=" & RS.Fields("OrderI").Value & "&CreditI=" & RS.Fields("CreditI").Value
                Else
                    ' With no valid contract the error is set here, and the ESC call below is
                    ' skipped.
                    isError = True
                    ErrCode = "101"
                    errMsg = "Khách không có hợp đồng hiệu lực"
                End If
                RS.Close()
            End If
            'E411 đã được truyền I6 (CustCredit) trước đó
        ElseIf T = "411" AndAlso Not String.IsNullOrEmpty(sEdi_I) Then
            RS.Open(String.Format("Select CreditI, AR_ClearMode From v_Cust2POS Cust2POS Where I = '{0}'", Replace(sEdi_I, "'", "''")))
            If Not RS.EOF Then
                MID = MID & "&OrderI=" & sEdi_I & "&CreditI=" & RS.Fields("CreditI").Value
            Else
                isError = True
                ErrCode = "101"
                errMsg = "Không thấy hợp đồng (v_Cust2POS) " & sEdi_I
            End If
            RS.Close()
        End If

        ' Runs only when no contract error was found. retResult receives a literal, so the ESC
        ' reply payload is not kept, while debugParams receives the full request text.
        If Not isError Then
            ESC_FuncParse(url, TOut, StdParams & MID, isError, ErrCode, errMsg, "")
            debugParams = StdParams & MID
        End If

    End Sub

    ''' <summary>
    ''' With useCache the value is kept in the session under "SYSPARAMVAL_" plus the parameter name,
    ''' so later calls in the same session skip the query. An empty or Null value fails the check
    ''' and is read from the database again each time. useCache True needs a current HttpContext
    ''' with a session.
    ''' </summary>
    Public Function readSysParamOrCached(ByRef rs As ADODB.Recordset, ByRef param As String, useCache As Boolean) As String
        If useCache Then
            Dim rkey = "SYSPARAMVAL_" & param
            Dim sVal As String
            If System.Web.HttpContext.Current.Session(rkey) <> "" Then
                readSysParamOrCached = System.Web.HttpContext.Current.Session(rkey)
            Else
                sVal = readSysparamNotMdef(rs, param)
                System.Web.HttpContext.Current.Session(rkey) = sVal
                readSysParamOrCached = sVal
            End If
        Else
            readSysParamOrCached = readSysparamNotMdef(rs, param)
        End If
    End Function

    ''' <summary>
    ''' Reads sysvalue for code param from MD.sysparams: a missing row gives "" and a Null value
    ''' gives Nothing. rs must be closed on entry and is closed again afterwards.
    ''' </summary>
    Public Function readSysparamNotMdef(ByRef rs As ADODB.Recordset, ByVal param As String) As String
        rs.Open("select sysvalue from MD.sysparams where C='" & Replace(param, "'", "''") & "'")
        If Not rs.EOF Then
            readSysparamNotMdef = IIf(IsDBNull(rs.Fields(0).Value), Nothing, rs.Fields(0).Value)
        Else
            readSysparamNotMdef = ""
        End If
        rs.Close()
    End Function

    ''' <summary>
    ''' Wraps ESC_FuncClient so that a failure becomes isError plus the exception text as the return
    ''' value instead of an exception; isError is never cleared here.
    ''' </summary>
    Private Function CallBOS(ByRef url As String, ByRef params As String, ByRef TimeOut_ms As Integer, ByRef isError As Boolean) As String
        Try
            CallBOS = ESC_FuncClient(url, params, TimeOut_ms)
        Catch ex As Exception
            isError = True
            CallBOS = ex.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Posts the JSON in params to the ESC_URL_CUSTARCHECK address and reads the JSON reply.
    ''' ResponseStatus "0" returns "" and writes ContractI and CreditArea into ContractNo and
    ''' creditarea. Any other status, a connection failure or a parse error returns a message that
    ''' starts with "@;". A non-numeric ESC_BTIMEOUT also ends in the Catch.
    ''' </summary>
    Public Function ESC_CustARCheck(ByRef RS As ADODB.Recordset, params As String, ByRef ContractNo As String, ByRef log As String, ByRef creditarea As String, Optional useCache As Boolean = True) As String
        Try
            Dim url As String = readSysParamOrCached(RS, "ESC_URL_CUSTARCHECK", useCache)
            Dim timeout As Integer = CInt(readSysParamOrCached(RS, "ESC_BTIMEOUT", useCache))
            Dim isErr As Boolean
            ' The regex replaces the AuthPwd value with *** in the log and allows backslash
            ' escapes inside the value; it allows no space after the colon, so it matches the
            ' compact JSON that CheckCredit and CheckCreditNew send.
            log &= "<br><textarea>" & url & ": " & System.Text.RegularExpressions.Regex.Replace(If(params, ""), """AuthPwd"":""(?:[^""\\]|\\.)*""", """AuthPwd"":""***""") & "</textarea>"
            Dim result = CallBOS(url, params, timeout, isErr)
            log &= "<br><textarea>" & result & "</textarea>"
            If Not isErr Then
                Dim jObj = JObject.Parse(result)
                ' JObject.Property returns Nothing for a missing field, so a reply without
                ' ResponseStatus throws on .Value and the Catch returns the generic message.
                Dim resCode As String = jObj.Property("ResponseStatus").Value.ToString

                If resCode <> "0" Then
                    Return "@;ErrCode=" & resCode & ". ErrMsg=" & jObj.Property("StatusDescription").Value.ToString
                Else
                    ContractNo = jObj.Property("ContractI").Value.ToString
                    creditarea = jObj.Property("CreditArea").Value.ToString
                    Return ""
                End If
            Else
                Return "@;Lỗi kết nối ESC!" & result
            End If
        Catch ex As Exception
            log &= "Lỗi ESC_CustARCheck (ESCUtility)! " & ex.ToString
            Return "@;Lỗi ESC_CustARCheck (ESCUtility)! "
        End Try
    End Function

    '--------------------------- PORTAL ---------------------------------------
    Public Function PortalCheck(ByRef RS As ADODB.Recordset, jObjReq As JObject, ByRef hashQuota As Hashtable, ByRef log As String, Optional useCache As Boolean = True) As String
        ' Gets a token, posts jObjReq to PORTAL_URL_CHECKQUOTA and, on reply code 02-002-00, adds
        ' each product's code and quotaId to hashQuota. It stops at the first product whose
        ' quotaCheck is False and returns its message, so products after it are not added. A code
        ' already present makes Hashtable.Add throw, and the Catch returns the generic error.
        Try
            Dim isErr As Boolean
            Dim timeout As Integer
            Dim msg As String = ""
            ' GetTokenPortal also sets timeout from PORTAL_TIMEOUT, which the quota request then
            ' uses.
            Dim token As String = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)
            If Not isErr Then
                Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_CHECKQUOTA", useCache)
                ' The token is shown as *** in the log, while the request body is logged in full.
                log &= "<br><textarea>" & url & " - " & "***" & " : " & jObjReq.ToString & "</textarea>"
                Dim result = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, jObjReq.ToString, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout)
                log &= "<br><textarea>" & result & "</textarea>"
                Dim jObjRes = JObject.Parse(result)
                If jObjRes.Property("code").Value = "02-002-00" Then
                    Dim dataJson = jObjRes.Property("data").Value.ToString
                    Dim list = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of PProduct))(dataJson)
                    For Each prd In list
                        ' Products with an empty code are still checked for quota but not stored.
                        If Not String.IsNullOrEmpty(prd.productCode) Then hashQuota.Add(prd.productCode, prd.quotaId)
                        If Not prd.quotaCheck Then
                            Return String.Format("@;Mặt hàng {0} - {1} không đủ hạn mức Portal!", prd.productCode, prd.productName)
                        End If
                    Next
                    Return "" 'OK
                Else
                    ' Any other code is returned with the reply's code and message fields; if
                    ' either field is missing, the Catch answers instead.
                    Return "@;PortalErrCode=" & jObjRes.Property("code").Value.ToString & ". ErrMsg=" & jObjRes.Property("message").Value.ToString
                End If
            Else
                Return msg
            End If
        Catch ex As Exception
            log &= "Lỗi PortalCheck (TRValidation)!" & ex.Message
            Return "@;Lỗi PortalCheck (TRValidation)!"
        End Try
    End Function

    ''' <summary>
    ''' Same flow as PortalCheck, but stores the whole PProduct for each code in dicQuota and fills
    ''' qHM from the reply's "qhm" object when it has one. When the reply has no "qhm", qHM keeps
    ''' the value it came in with, and CheckCreditNew passes it on to ESC either way.
    ''' </summary>
    Public Function PortalCheckNew(ByRef RS As ADODB.Recordset, jObjReq As JObject, ByRef dicQuota As Dictionary(Of String, PProduct), ByRef qHM As QHM, ByRef log As String, Optional useCache As Boolean = True) As String
        Try
            Dim isErr As Boolean
            Dim timeout As Integer
            Dim msg As String = ""
            Dim token As String = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)
            If Not isErr Then
                Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_CHECKQUOTA", useCache)
                log &= "<br><textarea>" & url & " - " & "***" & " : " & jObjReq.ToString & "</textarea>"
                Dim result = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, jObjReq.ToString, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout)
                log &= "<br><textarea>" & result & "</textarea>"
                Dim jObjRes = JObject.Parse(result)
                If jObjRes.Property("code").Value = "02-002-00" Then
                    Dim qh = jObjRes.Property("data").Value.ToString
                    Dim list = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of PProduct))(qh)
                    If jObjRes.ContainsKey("qhm") Then
                        qHM = Newtonsoft.Json.JsonConvert.DeserializeObject(Of QHM)(jObjRes.Property("qhm").Value.ToString)
                    End If
                    For Each prd In list
                        ' A duplicate productCode makes Dictionary.Add throw into the Catch,
                        ' ending the check with the generic message.
                        If Not String.IsNullOrEmpty(prd.productCode) Then dicQuota.Add(prd.productCode, prd)
                        If Not prd.quotaCheck Then
                            Return String.Format("@;Mặt hàng {0} - {1} không đủ hạn mức Portal!", prd.productCode, prd.productName)
                        End If
                    Next
                    Return "" 'OK
                Else
                    Return "@;PortalErrCode=" & jObjRes.Property("code").Value.ToString & ". ErrMsg=" & jObjRes.Property("message").Value.ToString
                End If
            Else
                Return msg
            End If
        Catch ex As Exception
            log &= "Lỗi PortalCheck (TRValidation)!" & ex.Message
            Return "@;Lỗi PortalCheck (TRValidation)!"
        End Try
    End Function


    ''' <summary>
    ''' Same as PortalCheckNew without reading qhm: each product that has a code is stored whole in
    ''' hashQuota, a Dictionary keyed by productCode.
    ''' </summary>
    Public Function PortalCheckNew2(ByRef RS As ADODB.Recordset, jObjReq As JObject, ByRef hashQuota As Dictionary(Of String, PProduct), ByRef log As String, Optional useCache As Boolean = True) As String
        Try
            Dim isErr As Boolean
            Dim timeout As Integer
            Dim msg As String = ""
            Dim token As String = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)
            If Not isErr Then
                Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_CHECKQUOTA", useCache)
                log &= "<br><textarea>" & url & " - " & "***" & " : " & jObjReq.ToString & "</textarea>"
                Dim result = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, jObjReq.ToString, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout)
                log &= "<br><textarea>" & result & "</textarea>"
                Dim jObjRes = JObject.Parse(result)
                If jObjRes.Property("code").Value = "02-002-00" Then
                    Dim dataJson = jObjRes.Property("data").Value.ToString
                    Dim list = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of PProduct))(dataJson)
                    For Each prd In list
                        If Not String.IsNullOrEmpty(prd.productCode) Then hashQuota.Add(prd.productCode, prd)
                        If Not prd.quotaCheck Then
                            Return String.Format("@;Mặt hàng {0} - {1} không đủ hạn mức Portal!", prd.productCode, prd.productName)
                        End If
                    Next
                    Return "" 'OK
                Else
                    Return "@;PortalErrCode=" & jObjRes.Property("code").Value.ToString & ". ErrMsg=" & jObjRes.Property("message").Value.ToString
                End If
            Else
                Return msg
            End If
        Catch ex As Exception
            log &= "Lỗi PortalCheck (TRValidation)!" & ex.Message
            Return "@;Lỗi PortalCheck (TRValidation)!"
        End Try
    End Function


    ''' <summary>
    ''' Logs in with PORTAL_USR and PORTAL_PWD and returns data.token when the reply code is
    ''' 01-001-00; otherwise it returns "" with isErr True and an "@;" message. It also sets timeout
    ''' from PORTAL_TIMEOUT for the caller's later requests, and on success msg holds an
    ''' informational line. isErr is only set, never cleared.
    ''' </summary>
    Public Function GetTokenPortal(ByRef RS As ADODB.Recordset, ByRef timeout As Integer, ByRef isErr As Boolean, ByRef msg As String, ByRef log As String, Optional useCache As Boolean = True) As String
        Try
            Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_AUTH", useCache)
            Dim userName As String = readSysParamOrCached(RS, "PORTAL_USR", useCache)
            Dim passWord As String = readSysParamOrCached(RS, "PORTAL_PWD", useCache)
            timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))
            Dim jObj As New JObject
            jObj.Add("username", userName)
            jObj.Add("password", passWord)

            ' The log gets a deep copy with the password masked, so the body actually sent keeps
            ' the real password.
            Dim jLog As JObject = CType(jObj.DeepClone(), JObject)
            jLog("password") = "***"
            log &= "<br><textarea>" & url & ": " & jLog.ToString & "</textarea>"
            ' The credentials travel in the JSON body; the token argument is empty for this call.
            Dim result As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, jObj.ToString, WebServiceUtility.AuthenticationSchemes.Basic, "", "application/json", timeout)
            log &= "<br><textarea>" & result & "</textarea>"

            Dim resObj As ResPortal = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResPortal)(result)
            If resObj.code = "01-001-00" Then
                msg = "Code=" & resObj.code & ". Msg=" & resObj.message
                ' A success reply whose data has no token field makes Property return Nothing, and
                ' this line throws into the Catch.
                Dim token As String = resObj.data.Property("token").Value
                Return token
            Else
                isErr = True
                msg = "@;ErrCode=" & resObj.code & ". ErrMsg=" & resObj.message
                Return ""
            End If
        Catch ex As Exception
            isErr = True
            msg = "@;Lỗi GetTokenPortal (TRValidation)!" & ex.ToString
            Return ""
        End Try
    End Function

    Public Sub PutPortal(ByRef RS As ADODB.Recordset, token As String, ByRef timeout As Integer, ByRef isErr As Boolean, ByRef resCode As String, ByRef msg As String,
                         ContractNo As String, TRNumber As String, batch As Long, txnid As Numerics.BigInteger, isEdit As Boolean, ByRef TrDate As Long,
                         ByRef prdList As List(Of PProduct), ByRef log As String, ByRef jObjReqStr As String, custCode As String, cCode As String, posCode As String, posName As String, sysU As String,
                         vehicleNo As String, driverNo As String, Optional useCache As Boolean = True)
        ' Sends one transaction to PORTAL_URL_PUTDATA with HTTP PUT: header fields, the product
        ' list, batch as refId, TRNumber as refNo and op "U" when isEdit, else "I". Reply code
        ' 02-003-00 counts as success; other codes set isErr and resCode, and an exception sets
        ' resCode "ERR". jObjReqStr returns the request body so a caller can log it.
        Try
            Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_PUTDATA", useCache)
            ' A positive timeout from an earlier GetTokenPortal call is reused; zero or less reads
            ' PORTAL_TIMEOUT.
            If timeout <= 0 Then timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))

            Dim jObj As New JObject
            jObj.Add("transDate", TrDate)
            jObj.Add("cCode", cCode)
            jObj.Add("posCode", posCode)
            jObj.Add("posName", posName)
            jObj.Add("custCode", custCode)
            jObj.Add("vehicleNo", vehicleNo)
            jObj.Add("driverNo", driverNo)
            ' Json.NET writes every public PProduct field, so fields the caller did not set go out
            ' as 0, null or false.
            jObj.Add("productList", JToken.FromObject(prdList))
            jObj.Add("contractNo", ContractNo)
            jObj.Add("refId", batch)
            jObj.Add("refNo", TRNumber)
            jObj.Add("op", IIf(isEdit, "U", "I").ToString) '"I" insert,"U" update
            jObj.Add("sysU", sysU)
            ' Here txnid goes through JToken.FromObject, while UpdatePortalVoucher sends txnid as
            ' text.
            jObj.Add("txnid", JToken.FromObject(txnid))
            jObjReqStr = jObj.ToString()
            log &= "<br><textarea>" & url & ": " & jObj.ToString & "</textarea>"

            Dim result As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.PUT, url, jObj.ToString, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout)
            log &= "<br><textarea>" & result & "</textarea>"

            Dim resObj = JObject.Parse(result)
            resCode = resObj.Property("code").Value.ToString

            If resCode = "02-003-00" Then
                msg = "Code=" & resCode & ". Msg=" & resObj.Property("message").Value.ToString
            Else
                isErr = True
                msg = "@;ErrCode=" & resCode & ". ErrMsg=" & resObj.Property("message").Value.ToString
            End If
        Catch ex As Exception
            isErr = True
            resCode = "ERR"
            msg = "@;Lỗi PutDataPortal (TRValidation)!" & ex.ToString
        End Try
    End Sub

    Public Sub UpdatePortalVoucher(ByRef RS As ADODB.Recordset, token As String, ByRef timeout As Integer, ByRef isErr As Boolean, ByRef resCode As String, ByRef msg As String,
                         status As Integer, voucherId As String, pointUsed As Decimal, txnId As Numerics.BigInteger, ByRef log As String, posId As String, britetorId As String,
                         licenseId As String, company As String, pos As String, ByRef jObjReqStr As String, Optional useCache As Boolean = True)
        ' Sends a voucher status change to PORTAL_URL_UPDATEVOUCHER with HTTP PUT; reply code
        ' 02-006-00 is success, and other codes set isErr and resCode as in PutPortal. voucherId
        ' and posId must hold whole numbers, because CLng of other text throws into the Catch with
        ' resCode "ERR". licenseId goes out as vehicleNo, and txnId is sent twice, as refId and as
        ' txnid text.
        Try
            Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_UPDATEVOUCHER", useCache)
            If timeout <= 0 Then timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))

            Dim jObj As New JObject
            jObj.Add("status", status)
            jObj.Add("voucherId", CLng(voucherId))
            jObj.Add("pointUsed", pointUsed)
            jObj.Add("refId", JToken.FromObject(txnId))
            jObj.Add("posId", CLng(posId))
            jObj.Add("britetorId", britetorId)
            jObj.Add("vehicleNo", licenseId)
            jObj.Add("company", company)
            jObj.Add("pos", pos)
            jObj.Add("txnid", txnId.ToString)

            ' ServicePointManager.SecurityProtocol is process-wide, so this setting also applies
            ' to later connections that use the default, not only this request.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            jObjReqStr = jObj.ToString()
            log &= "<br><textarea>" & url & ": " & jObj.ToString & "</textarea>"

            Dim result As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.PUT, url, jObj.ToString, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout)
            log &= "<br><textarea>" & result & "</textarea>"

            Dim resObj = JObject.Parse(result)
            resCode = resObj.Property("code").Value.ToString

            If resCode = "02-006-00" Then
                msg = "Code=" & resCode & ". Msg=" & resObj.Property("message").Value.ToString
            Else
                isErr = True
                msg = "@;ErrCode=" & resCode & ". ErrMsg=" & resObj.Property("message").Value.ToString
            End If
        Catch ex As Exception
            isErr = True
            resCode = "ERR"
            msg = "@;Lỗi UpdatePortalVoucher (TRValidation)!" & ex.ToString
        End Try
    End Sub

    '============== Put (add) Portal, get token --> put into Portal ==================
    Public Sub PutPortalWithAuthen(ByRef RS As ADODB.Recordset, ByRef isErr As Boolean, ByRef resCode As String, ByRef msg As String,
                         ContractNo As String, TRNumber As String, batch As Long, txnid As Numerics.BigInteger, isEdit As Boolean, ByRef TrDate As Long,
                         ByRef prdList As List(Of PProduct), ByRef log As String, custCode As String, cCode As String, posCode As String, posName As String, sysU As String,
                         vehicleNo As String, driverNo As String, Optional useCache As Boolean = True)
        ' Runs GetTokenPortal and then PutPortal with the timeout that the token call read. On any
        ' failure the text of an insert into PORTALSynchLog, with operation PURCHASE and the batch
        ' number, is stored in SQLLog rather than run directly.
        Dim timeout As Integer
        Try
            Dim token As String = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)
            Dim jObjReqStr = ""
            If Not isErr Then
                PutPortal(RS, token, timeout, isErr, resCode, msg, ContractNo, TRNumber, batch, txnid, isEdit, TrDate, prdList, log, jObjReqStr, custCode, cCode, posCode, posName, sysU, vehicleNo, driverNo, useCache)
            End If
            If isErr Then
                ' Logs the request body when PutPortal built one; after a token failure it is
                ' still empty, so the error message is logged instead.
                jObjReqStr = IIf(Not String.IsNullOrEmpty(jObjReqStr), jObjReqStr, msg)
                ' Apostrophes in the logged text become backticks and it is cut to 1800
                ' characters, so the quoted value stays one SQL literal; the whole statement then
                ' goes through SQLCharConvert into the outer insert.
                Dim sqlcSynLog As String = String.Format("Insert Into PORTALSynchLog(LogTime, CompanyId, POSID, OPName, OPType, Tbatch, ErrCode, ErrMsg) Values({0},'{1}','{2}','PURCHASE','I',{3},'{4}','{5}')",
                                         JALBEZA.localsetting.SQLgetDate, Replace(cCode, "'", "''"), Replace(posCode, "'", "''"), batch, Replace(resCode, "'", "''"), Left(Replace(jObjReqStr, "'", "`"), 1800))
                ' An INSERT returns no rows, so the state check closes RS only if Open left it
                ' open.
                RS.Open("Insert into SQLLog Values(-2, 'PORTAL', 'I', " & JALBEZA.databasesys.SQLCharConvert(sqlcSynLog) & ", " & JALBEZA.localsetting.SQLgetDate & ", 0)")
                If RS.State <> ADODB.ObjectStateEnum.adStateClosed Then RS.Close()
            End If
        Catch ex As Exception
            isErr = True
            msg = "@;Lỗi PutDataPortal (TRValidation)!" & ex.ToString
        End Try
    End Sub

    '============== Update (edit) Portal, get token --> update Portal ==================
    Public Sub UpdatePortalVoucherWithAuthen(ByRef RS As ADODB.Recordset, ByRef isErr As Boolean, ByRef resCode As String, ByRef msg As String,
                         status As Integer, voucherId As String, pointUsed As Decimal, txnId As Numerics.BigInteger, ByRef log As String,
                         cCode As String, posCode As String, posId As String, britetorId As String,
                         licenseId As String, Optional useCache As Boolean = True)
        ' Same pattern as PutPortalWithAuthen for voucher updates: cCode and posCode go to
        ' UpdatePortalVoucher as company and pos. A failure is logged with operation VOUCHER and
        ' txnId in the Tbatch column, while the SQLLog row is marked 'U'.
        Dim timeout As Integer
        Try
            Dim token As String = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)
            Dim jObjReqStr = ""

            If Not isErr Then UpdatePortalVoucher(RS, token, timeout, isErr, resCode, msg, status, voucherId, pointUsed, txnId, log, posId, britetorId, licenseId, cCode, posCode, jObjReqStr, useCache)
            If isErr Then
                jObjReqStr = IIf(Not String.IsNullOrEmpty(jObjReqStr), jObjReqStr, msg)
                Dim sqlcSynLog As String = String.Format("Insert Into PORTALSynchLog(LogTime, CompanyId, POSID, OPName, OPType, Tbatch, ErrCode, ErrMsg) Values({0},'{1}','{2}','VOUCHER','I',{3},'{4}','{5}')",
                                         JALBEZA.localsetting.SQLgetDate, Replace(cCode, "'", "''"), Replace(posCode, "'", "''"), txnId, Replace(resCode, "'", "''"), Left(Replace(jObjReqStr, "'", "`"), 1800))
                RS.Open("Insert into SQLLog Values(-2, 'PORTAL', 'U', " & JALBEZA.databasesys.SQLCharConvert(sqlcSynLog) & ", " & JALBEZA.localsetting.SQLgetDate & ", 0)")
                If RS.State <> ADODB.ObjectStateEnum.adStateClosed Then RS.Close()
            End If
        Catch ex As Exception
            isErr = True
            msg = "@;Lỗi UpdatePortalVoucher (TRValidation)!" & ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the portal data of a batch with a token the caller already holds.
    ''' PORTAL_URL_DELETEDATA is a format string whose {0} receives batch: a value ending in "/{0}"
    ''' with batch 15 ends in "/15". The same URL is also passed as the body argument, and reply
    ''' code 02-004-00 counts as success.
    ''' </summary>
    Public Sub DeleteDataPortal(ByRef RS As ADODB.Recordset, token As String, ByRef timeout As Integer, ByRef isErr As Boolean, ByRef msg As String,
                                batch As Long, Optional useCache As Boolean = True)
        Try
            Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_DELETEDATA", useCache)
            url = String.Format(url, batch)

            If timeout <= 0 Then timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))
            Dim resObj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResPortal)(WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.DELETE, url, url, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout))
            If resObj.code = "02-004-00" Then
                msg = "Code=" & resObj.code & ". Msg=" & resObj.message
            Else
                isErr = True
                msg = "@;ErrCode=" & resObj.code & ". ErrMsg=" & resObj.message
            End If
        Catch ex As Exception
            isErr = True
            msg = "@;Lỗi PutDataPortal (TRValidation)!" & ex.ToString
        End Try

    End Sub

    ' ================== ESC ==================
    Public Class ResPortal
        ''' <summary>
        ''' Json.NET fills these fields by name from the login and delete replies; data stays a raw
        ''' JObject so GetTokenPortal can read token from it.
        ''' </summary>
        Public code As String
        Public message As String
        Public data As JObject
    End Class

    ''' <summary>
    ''' Product line exchanged with the portal in both directions: sent in productList and read back
    ''' from the quota reply's data array, where Json.NET fills whichever fields the reply names,
    ''' including quotaCheck.
    ''' </summary>
    Public Class PProduct
        Public Sub New(ByVal pCode As String, ByVal pName As String, quantity As Decimal, gia As Decimal, amt As Decimal, quota As Long, custQuata As Long)
            quotaId = quota
            productCode = pCode
            productName = pName
            qty = quantity
            price = gia
            amount = amt
            custQuotaId = custQuata
        End Sub

        ''' <summary>
        ''' Leaves quotaId, productName and custQuotaId at their defaults, so a request built this
        ''' way sends 0 and null for them.
        ''' </summary>
        Public Sub New(ByVal pCode As String, quantity As Decimal, gia As Decimal, amt As Decimal)
            productCode = pCode
            qty = quantity
            price = gia
            amount = amt
        End Sub

        ''' <summary>
        ''' Json.NET uses this parameterless constructor when it deserializes the reply list.
        ''' </summary>
        Public Sub New()

        End Sub

        Public quotaId As Long
        Public productCode As String
        Public productName As String
        Public qty As Decimal
        Public price As Decimal
        Public amount As Decimal
        Public quotaCheck As Boolean
        Public custQuotaId As Long ' Dành cho việc tính lại số lượng cho TR2306 (VOUCHER)
        Public dayRemain As Decimal
        Public weekRemain As Decimal
        Public monthRemain As Decimal
        Public totalRemain As Decimal
        Public voucherexp As String
        Public vehicleType As Long
    End Class

    ''' <summary>
    ''' Read from the quota reply's "qhm" object by PortalCheckNew and sent on to ESC as "QHM" by
    ''' CheckCreditNew; nothing in this module reads its fields.
    ''' </summary>
    Public Class QHM
        Public custQuotaId As Long
        Public rootCustId As Long
        Public custId As Long
        Public toCustId As Long
        Public creditCustId As Long
        Public ivCustId As Long
        Public pointCustId As Long
        Public britetorIdOfPointCust As String
        Public amtCredit As Decimal
        Public qtyCredit As Decimal
        Public PQtyLimit As List(Of QtyLimit)
        Public PGrpQtyLimit As List(Of QtyLimit)
    End Class

    ''' <summary>
    ''' Product line for the ESC credit check, serialized into TRXLines under these PascalCase
    ''' names; all values are text, so the caller formats the numbers.
    ''' </summary>
    Public Class EProduct
        Public Sub New(ByVal pCode As String, quantity As String, gia As String, amt As String)
            ProductCode = pCode
            Qty = quantity
            Price = gia
            SubTotal = amt
        End Sub

        Public ProductCode As String
        Public Qty As String
        Public Price As String
        Public SubTotal As String
    End Class

    Public Enum VOUCHERSTATUS
        HUY = 0
        CHUASUDUNG = 1
        DADANGKY = 2
        DASUDUNG = 3
    End Enum


    ''' <summary>
    ''' Element of the two limit lists in QHM, filled by Json.NET from the qhm object.
    ''' </summary>
    Public Structure QtyLimit
        Dim i As Long
        Dim c As String
        Dim n As String
        Dim qty As Decimal
    End Structure


    ''' <summary>
    ''' Runs the ESC credit check and, if it passes, the portal quota check when the credit area has
    ''' AreaScope 1. An empty creditarea skips both and returns "". creditarea is ByRef and
    ''' ESC_CustARCheck overwrites it, so the AreaScope query uses the value ESC returned. The
    ''' portal receives britetorId as custCode.
    ''' </summary>
    Public Function CheckCredit(ByRef RS As ADODB.Recordset, ByRef creditarea As String, ByRef TrDate As Long, ByRef hashQuota As Hashtable, ByRef ContractNo As String, ByRef log As String, CC As String, posName As String, vehicleNo As String, driverNo As String, portal_prdList As List(Of PProduct), esc_prdList As List(Of EProduct), britetorId As String, custCode As String, Optional useCache As Boolean = True) As String
        Dim msg As String = ""

        If creditarea <> "" Then
            Dim uUSER As String = readSysParamOrCached(RS, "ESC_AUTH_USR", useCache)
            Dim pPASS As String = readSysParamOrCached(RS, "ESC_AUTH_PWD", useCache)
            Dim jObjc As New JObject
            jObjc.Add("authUsr", uUSER)
            jObjc.Add("AuthPwd", pPASS)
            jObjc.Add("PLXID", britetorId)
            jObjc.Add("CompanyCode", CC)
            jObjc.Add("POSCode", posName)
            jObjc.Add("TRXDate", TrDate.ToString)
            jObjc.Add("CreditArea", creditarea)
            jObjc.Add("TRXLines", JToken.FromObject(esc_prdList))


            msg = ESC_CustARCheck(RS, jObjc.ToString(Newtonsoft.Json.Formatting.None), ContractNo, log, creditarea, useCache)
            If String.IsNullOrEmpty(msg) Then
                ' ================== ESC ==================

                Dim AreaScope As String = "0"
                ' A Null AreaScope or a missing row leaves "0", which skips the portal check.
                RS.Open(String.Format("SELECT CA.AreaScope FROM MD.CreditArea CA WHERE CA.I = '{0}'", Replace(creditarea, "'", "''")))
                If Not RS.EOF Then
                    AreaScope = IIf(IsDBNull(RS.Fields("AreaScope").Value), "0", RS.Fields("AreaScope").Value.ToString)
                End If
                RS.Close()

                ' AreaScope is a string compared with the number 1, so VB converts it to a number
                ' and "1" passes.
                If AreaScope = 1 Then
                    'Quota
                    jObjc = New JObject
                    jObjc.Add("transDate", TrDate)
                    jObjc.Add("cCode", CC)
                    jObjc.Add("posCode", posName)
                    jObjc.Add("custCode", britetorId)
                    jObjc.Add("vehicleNo", vehicleNo)
                    jObjc.Add("driverNo", driverNo)
                    jObjc.Add("contractNo", ContractNo)
                    jObjc.Add("productList", JToken.FromObject(portal_prdList))
                    msg = PortalCheck(RS, jObjc, hashQuota, log, useCache)
                End If
            End If
        End If

        Return msg
    End Function

    ''' <summary>
    ''' Reverses CheckCredit's order: the portal quota check runs first when isCheckPortal is set,
    ''' and ESC runs only if that check passed or was skipped, with qHM added to its request. An
    ''' empty creditarea skips both. Any exception returns a fixed message that has no "@;" prefix.
    ''' </summary>
    Public Function CheckCreditNew(ByRef RS As ADODB.Recordset, ByRef creditarea As String, ByRef TrDate As Long, ByRef dicQuota As Dictionary(Of String, PProduct), ByRef qHM As QHM, ByRef ContractNo As String, ByRef log As String, CC As String, posName As String, vehicleNo As String, driverNo As String, portal_prdList As List(Of PProduct), esc_prdList As List(Of EProduct), britetorId As String, isCheckPortal As Boolean, Optional useCache As Boolean = True) As String
        Dim msg As String = ""
        Dim jObjc As New JObject
        If creditarea <> "" Then
            Try
                If isCheckPortal Then
                    'Quota
                    jObjc = New JObject
                    jObjc.Add("transDate", TrDate)
                    jObjc.Add("cCode", CC)
                    jObjc.Add("posCode", posName)
                    jObjc.Add("custCode", britetorId)
                    jObjc.Add("vehicleNo", vehicleNo)
                    jObjc.Add("driverNo", driverNo)
                    jObjc.Add("contractNo", ContractNo)
                    jObjc.Add("productList", JToken.FromObject(portal_prdList))
                    msg = PortalCheckNew(RS, jObjc, dicQuota, qHM, log, useCache)
                End If
                If String.IsNullOrEmpty(msg) Then
                    Dim uUSER As String = readSysParamOrCached(RS, "ESC_AUTH_USR", useCache)
                    Dim pPASS As String = readSysParamOrCached(RS, "ESC_AUTH_PWD", useCache)
                    jObjc = New JObject
                    jObjc.Add("authUsr", uUSER)
                    jObjc.Add("AuthPwd", pPASS)
                    jObjc.Add("PLXID", britetorId)
                    jObjc.Add("CompanyCode", CC)
                    jObjc.Add("POSCode", posName)
                    jObjc.Add("TRXDate", TrDate.ToString)
                    jObjc.Add("CreditArea", creditarea)
                    jObjc.Add("TRXLines", JToken.FromObject(esc_prdList))
                    ' qHM is Nothing when the portal was skipped and the caller passed none, or
                    ' when the reply had no qhm; Nothing is then passed as the property value.
                    jObjc.Add("QHM", If(qHM IsNot Nothing, JToken.FromObject(qHM), Nothing))
                    msg = ESC_CustARCheck(RS, jObjc.ToString(Newtonsoft.Json.Formatting.None), ContractNo, log, creditarea, useCache)
                End If
            Catch ex As Exception
                msg = "Lỗi CheckCreditNew(...)"
            End Try
        End If

        Return msg
    End Function

    ''' <summary>
    ''' Sends one batch to ESC in two calls: the first posts the POS credentials and gets a value
    ''' back in its "$OK:" payload, and the second runs ESC_SendT over table T2011 with that value
    ''' added as MKSK and twice the timeout. Any failure is recorded in SQLLog as an ESCSynchLog
    ''' insert and returned as a message with the code; success returns "".
    ''' </summary>
    Public Function PutESC(ByRef RS As ADODB.Recordset, posId As String, ccId As String, ByRef ESC_Error As Boolean, ByRef ESC_ErrCode As String, ByRef ESC_ErrMsg As String, isEdit As Boolean, TType As String, Batch As Long, Optional useCache As Boolean = True) As String
        Dim dummy1 As String = "", dummy2 As String
        Dim ESC_OpType As String = IIf(isEdit, "U", "I")
        Dim POS_K1 As String
        Dim Params As String, ESCurl As String
        Dim posCode As String = "", CC As String = "", timeout As Integer

        Try
            ' With no POS row the Fields reads throw at EOF and the outer Catch reports it; RS
            ' stays open then and is closed before logging.
            RS.Open("Select K1, C From POS Where I='" & Replace(posId, "'", "''") & "'")
            POS_K1 = RS.Fields(0).Value
            posCode = RS.Fields(1).Value
            RS.Close()

            Dim ESC_AR_CLEAR_MODE As String = readSysParamOrCached(RS, "ESC_AR_CLEAR_MODE", useCache)

            ' TKSK is the MD5 of posCode, "_" and K1: posCode P01 with K1 9 hashes the text
            ' "P01_9".
            Params = "COMPANYID=" & ccId & "&POSID=" & posCode & "&TKSK=" & Md5HashGen(posCode & "_" & CStr(POS_K1)) & "&ESC_AR_CLEAR_MODE=" & ESC_AR_CLEAR_MODE
            ESCurl = readSysParamOrCached(RS, "ESC_URL", useCache)
            timeout = CInt(readSysParamOrCached(RS, "ESC_BTIMEOUT", useCache))
            ESC_FuncParse(ESCurl, timeout, Params, ESC_Error, ESC_ErrCode, ESC_ErrMsg, dummy1)
            If Not ESC_Error Then
                ' sua 19-6-2018, cho phép từ E608, E502 vẫn bắt chi tiết qua ESC (loại từ GL, cấp qua GL rồi, chỉ dánh dấu lên ESC)
                Dim Is_GLStyle As Boolean = InStr("," & readSysParamOrCached(RS, "ESC_GL_TCODES", useCache) & ",", "," & TType & ",") > 0
                Try
                    ' An exception in ESC_SendT sets only ESC_Error; ErrCode and ErrMsg keep
                    ' whatever they held, so the returned text may carry no detail.
                    ESC_SendT(RS, "T2011", ESCurl, timeout * 2, Params & "&MKSK=" & dummy1, ESC_OpType, Is_GLStyle, Batch, ESC_Error, ESC_ErrCode, ESC_ErrMsg, "")
                Catch
                    ESC_Error = True
                End Try
            End If
        Catch ex As Exception
            ESC_Error = True
            ESC_ErrMsg = "@;Lỗi PutESC " & ex.Message
        End Try
        If ESC_Error Then
            ' Apostrophes in the message become backticks and it is cut to 1800 characters before
            ' it goes into the quoted value.
            Dim sSqlstr As String = "Insert Into ESCSynchLog Values(" & JALBEZA.localsetting.SQLgetDate & ", '" & Replace(ccId, "'", "''") & "', '" & Replace(posCode, "'", "''") & "', 'T','" & ESC_OpType & "'," & Batch & ",'" & Replace(ESC_ErrCode, "'", "''") & "','" & Left(Replace(ESC_ErrMsg, "'", "`"), 1800) & "')"
            Try
                If RS.State <> ADODB.ObjectStateEnum.adStateClosed Then RS.Close()
                RS.Open("Insert into SQLLog Values(-2, 'ESC', 'I', " & JALBEZA.databasesys.SQLCharConvert(sSqlstr) & ", " & JALBEZA.localsetting.SQLgetDate & ", 0)")
            Catch
            Finally
                If RS.State <> ADODB.ObjectStateEnum.adStateClosed Then RS.Close()
            End Try
            Return "Không kết nối được với trung tâm dữ liệu! /code = " & ESC_ErrCode & ". ErrMsg=" & ESC_ErrMsg
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Maps portal PIN codes to two-character codes: "00" for success, "07" for unlisted codes and
    ''' "05" for a refused login or an exception. Sysparams are read with useCache False, so no
    ''' session is needed and changes take effect at once.
    ''' </summary>
    Public Sub VerifyPIN(ByRef RS As ADODB.Recordset, ByRef jObjReq As JObject, ByRef resCode As String, ByRef resMsg As String, ByRef log As String)
        Dim timeout As Integer
        Dim isErr As Boolean
        Try
            Dim msg As String = ""
            ' The token call also supplies timeout; its failure maps to "05" with the token call's
            ' message.
            Dim token As String = GetTokenPortal(RS, timeout, isErr, msg, log, False)
            If isErr Then
                resCode = "05"
                resMsg = msg
                Return
            End If
            Dim url As String = readSysParamOrCached(RS, "PORTAL_URL_CHECKPIN", False)
            If timeout <= 0 Then timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", False))
            ' This log uses CRLF lines instead of the HTML textarea fragments the other Portal
            ' calls write.
            log &= vbCrLf & url & ": " & jObjReq.ToString & vbCrLf
            Dim result As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, url, jObjReq.ToString, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout)
            log &= vbCrLf & result & vbCrLf
            Dim resObj = JObject.Parse(result)
            Dim code As String = resObj.Property("code").Value.ToString

            If code = "01-004-00" Then
                resCode = "00"
                resMsg = "Thành công!"
            Else
                ' Codes other than the seven listed become "07"; for every non-success code resMsg
                ' is the reply's own message.
                Select Case code
                    Case "01-004-01"
                        resCode = "03"
                    Case "01-004-02"
                        resCode = "22"
                    Case "01-004-03"
                        resCode = "23"
                    Case "01-004-04"
                        resCode = "24"
                    Case "01-004-05"
                        resCode = "25"
                    Case "01-004-06"
                        resCode = "02"
                    Case "01-004-07"
                        resCode = "04"
                    Case Else
                        resCode = "07"
                End Select
                resMsg = resObj.Property("message").Value.ToString
            End If
        Catch ex As Exception
            resCode = "05"
            resMsg = String.Format("Không kết nối Portal: {0}", ex.Message)
            log &= ex.ToString
        End Try
    End Sub

End Module

' Checks a transaction against external services and sends its product lines to a portal service.
' Each portal call first takes a bearer token from GetTokenPortal and reads its URL and timeout
' through readSysParamOrCached. PortalCheck fills hashQuota with product code to quota id, and
' PutDataPortal then looks up each product's quota id there, so the check must run before the
' send. Errors come back as text starting with "@;", with "" or an informational message on
' success, and every request and response is appended to log inside textarea tags.
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports JALBEZA
Imports BOSG.mdef
Imports WebUtils

Partial Public Module EvalTR

    ''' <summary>
    ''' Reads one sysvalue from MD.sysparams by key, with single quotes in the key doubled. The
    ''' result is "" when no row matches and Nothing when the row's value is DBNull. rs must be
    ''' closed on entry because it is opened here, and it is closed again before returning.
    ''' </summary>
    Public Function readSysparamNotMdef(ByRef rs As ADODB.Recordset, ByRef param As String) As String
        rs.Open(localsetting.QryCheckRW("select sysvalue from MD.sysparams where C='" & Replace(param, "'", "''") & "'"))
        If Not rs.EOF Then
            readSysparamNotMdef = IIf(IsDBNull(rs.Fields(0).Value), Nothing, rs.Fields(0).Value)
        Else
            readSysparamNotMdef = ""
        End If
        rs.Close()
    End Function

    ''' <summary>
    ''' Runs a credit check through clsCustCredit and returns "" on success, with ContractNo set. It
    ''' returns an "@;" message on a connection error, a non-zero ResponseStatus or any exception.
    ''' </summary>
    Function ESC_CustARCheck(ByRef RS As ADODB.Recordset _
                                , ByVal params As String, ByRef ContractNo As String _
                                , ByRef log As String, Optional useCache As Boolean = True) As String

        Dim msg As String = ""
        Dim esc As New clsCustCredit(params)
        Dim xml As String = ""
        Dim isErr As Boolean = False
        Dim errCode As Integer

        Try
            ' mCreditCheck fills xml with the raw reply and errCode with a status. Any errCode
            ' other than zero is treated as a connection failure, whatever the reply holds.
            msg = esc.mCreditCheck(xml, errCode, msg)
            esc.Close()
            esc = Nothing
            isErr = IIf(errCode = 0, False, True)
            log = log & "<br><textarea>" & xml & "</textarea>"

            If Not isErr Then

                Dim jo As JObject = JObject.Parse(xml)
                Dim eCode As String = jo.Property("ResponseStatus").Value.ToString()
                ' The reply is JSON, and a ResponseStatus of "0" is success. For example, a status
                ' of "5" returns "@;ErrCode=5. ErrMsg=" followed by the StatusDescription.
                If eCode <> "0" Then
                    Return "@;ErrCode=" & eCode & ". ErrMsg=" & _
                       jo.Property("StatusDescription").Value.ToString()
                Else
                    ContractNo = jo.Property("ContractI").Value.ToString()
                End If
            Else
                Return "@;Lỗi kết nối ESC!" & xml
            End If

            Return ""
        Catch ex As Exception
            Return "@;" & "Lỗi ESC_CustARCheck (TRValidation)! " & ex.ToString()
        End Try

    End Function

    ''' <summary>
    ''' Posts jObjReq to the quota-check URL with a fresh token. It returns "" only when every
    ''' product in the reply passes its quota check. hashQuota is filled as a side effect for
    ''' PutDataPortal to use later.
    ''' </summary>
    Public Function PortalCheck(ByRef RS As ADODB.Recordset , _
                                   ByVal jObjReq As JObject, ByRef hashQuota As Hashtable, _
                                   ByRef log As String, _
                                   Optional useCache As Boolean = True) As String
        Try
            Dim strURL As String
            Dim token As String
            Dim timeout As Integer
            Dim res As String
            Dim oRes As JObject
            Dim isErr As Boolean
            Dim msg As String = ""
            Dim prdList As List(Of PProduct)
            token = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)

            ' isErr starts False as a local, and only GetTokenPortal can set it, so a failed login
            ' returns its "@;" message without calling the quota URL.
            If Not isErr Then
                strURL = readSysParamOrCached(RS, "PORTAL_URL_CHECKQUOTA", useCache)
                log &= "<br><textarea>" & strURL & " - *** : " & jObjReq.ToString() & "</textarea>"
                res = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.Post, strURL, jObjReq.ToString(), WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout, Nothing)
                log &= "<br><textarea>" & res & "</textarea>"
                oRes = JObject.Parse(res)

                ' "02-002-00" is the only code this method accepts as success. Any other code
                ' returns the reply's code and message.
                If CType(oRes.Property("code").Value, String) = "02-002-00" Then

                    prdList = JsonConvert.DeserializeObject(Of List(Of PProduct))(oRes.Property("data").Value.ToString())

                    For Each prd As PProduct In prdList
                        ' Hashtable.Add throws on a duplicate product code, and the outer Catch
                        ' turns that into an "@;" error. Products with an empty code get no quota
                        ' entry.
                        If Not String.IsNullOrEmpty(prd.productCode) Then hashQuota.Add(prd.productCode, prd.quotaId)
                        ' This returns at the first product that fails, so hashQuota keeps only
                        ' the entries added before it.
                        If Not prd.quotaCheck Then
                            Return String.Format("@;Mặt hàng {0} - {1} không đủ hạn mức Portal!", prd.productCode, prd.productName)
                        End If
                    Next

                    Return ""
                Else
                    Return "@;ErrCode=" & oRes.Property("code").Value.ToString() & ". ErrMsg=" & _
                               oRes.Property("message").Value.ToString()
                End If
            Else
                Return msg
            End If

        Catch ex As Exception
            Return "@;" & "Lỗi PortalCheck (TRValidation)!" & ex.ToString()
        End Try

    End Function

    ''' <summary>
    ''' Logs in to the portal and returns the token from data.token when the reply code is
    ''' "01-001-00". It also sets timeout from PORTAL_TIMEOUT for the calls that follow. On failure
    ''' it returns "" with isErr set True and msg starting "@;". It never sets isErr back to False,
    ''' so the caller's starting value stands on success.
    ''' </summary>
    Public Function GetTokenPortal(ByRef RS As ADODB.Recordset _
                                    , ByRef timeout As Integer, ByRef isErr As Boolean _
                                    , ByRef msg As String, ByRef log As String _
                                    , Optional useCache As Boolean = True) As String

        Try
            Dim strURL As String
            Dim rData As JObject
            Dim res As String
            Dim oResAtuhn As ResPortal
            Dim USR As String
            Dim PWD As String
            Dim token As String

            strURL = readSysParamOrCached(RS, "PORTAL_URL_AUTH", useCache)
            USR = readSysParamOrCached(RS, "PORTAL_USR", useCache)
            PWD = readSysParamOrCached(RS, "PORTAL_PWD", useCache)
            ' CInt throws when the parameter is not numeric, and the Catch turns that into a login
            ' error.
            timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))
            rData = New JObject
            rData.Add("username", USR)
            rData.Add("password", PWD)
            ' A second object with the password replaced by "***" is what gets written to log. The
            ' real credentials go only in the request body.
            Dim logData As JObject = New JObject
            logData.Add("username", USR)
            logData.Add("password", "***")
            log &= "<br><textarea>" & strURL & ": " & logData.ToString() & "</textarea>"
            res = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.Post, strURL, rData.ToString(), WebServiceUtility.AuthenticationSchemes.None, "", "application/json", timeout, Nothing)
            log &= "<br><textarea>" & res & "</textarea>"
            oResAtuhn = JsonConvert.DeserializeObject(Of ResPortal)(res)

            If oResAtuhn.code = "01-001-00" Then
                msg = "Code=" & oResAtuhn.code & ". Msg=" & oResAtuhn.message
                token = CType(oResAtuhn.data.Property("token").Value, String)
                Return token
            Else
                isErr = True
                msg = "@;ErrCode=" & oResAtuhn.code & ". ErrMsg=" & _
                            oResAtuhn.message
                Return ""
            End If

        Catch ex As Exception
            isErr = True
            msg = "@;" & "Lỗi GetTokenPortal (TRValidation)!" & ex.ToString()
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the product list from the form rows and sends it with PutPortal. On failure it writes
    ''' an error row to PORTALSynchLog, directly or through SQLLog. hashQuota must already hold the
    ''' quota ids from PortalCheck.
    ''' </summary>
    Public Sub PutDataPortal(ByRef RS As ADODB.Recordset, ByVal token As String _
                             , ByRef timeout As Integer, ByRef isErr As Boolean _
                             , ByRef resCode As String, ByRef msg As String _
                             , ByVal hashQuota As Hashtable, ByVal ContractNo As String _
                             , ByVal batch As Long, ByVal isEdit As Boolean _
                             , ByRef TrDate As Long, ByRef log As String _
                             , Optional useCache As Boolean = True)

        Try

            Dim frm As String = frmitem("elmCode1")
            Dim prdList As New List(Of PProduct)
            Dim prdCode As String
            Dim prdName As String
            Dim frmRows As Integer = CInt(frmitem("waterMaxLines" & frm))
            Dim cCode As String = ExtractCodePart(frmitem("src" & frmitem("elmCode1")))

            ' Index i runs from 1 to the count frmitem gives for "waterMaxLines" plus frm. A blank
            ' first cell skips that index.
            For i As Integer = 1 To frmRows
                Try
                    Dim tmpRes As String = frmcell(frm, 0, i).Trim()
                    If tmpRes = "" Then
                        Continue For
                    End If

                    prdCode = ExtractCodePart(tmpRes).Trim()
                    ' The name is taken after the first " - ". For "A01 - Diesel", InStr gives 4
                    ' and Mid from 6 gives " Diesel", trimmed to "Diesel". With no " - ", InStr
                    ' gives 0 and the name is the text from its second character.
                    prdName = Mid(tmpRes, InStr(tmpRes, " - ") + 2).Trim

                    ' Cells 6, 7 and 16 have number separators removed before the Decimal
                    ' conversion. The quota id comes from hashQuota by product code, and a
                    ' Hashtable gives Nothing for a code it does not hold.
                    prdList.Add(New PProduct(prdCode, prdName _
                                             , CDec(CDblNull(RemNumSepr(frmcell(frm, 6, i).Trim))) _
                                             , CDec(CDblNull(RemNumSepr(frmcell(frm, 7, i).Trim))) _
                                             , CDec(CDblNull(RemNumSepr(frmcell(frm, 16, i).Trim))) _
                                             , hashQuota(ExtractCodePart(frmcell(frm, 0, i).Trim))))
                Catch ex As Exception
                    ' A row that was not posted ends the loop. Any other row that fails to convert
                    ' stops the send, and the error is reported through isErr and msg.
                    If frmcell(frm, 0, i) Is Nothing Then Exit For
                    Throw
                End Try
            Next

            ' The arguments are positional. PutPortal's custCode gets the code taken from the
            ' form, its cCode gets Session U_Company, and both posCode and posName get Session
            ' U_POSNAME.
            PutPortal(RS, token _
                      , timeout, isErr _
                      , resCode, msg _
                      , ContractNo, batch _
                      , isEdit, TrDate _
                      , prdList, log, cCode _
                      , HttpContext.Current.Session("U_Company").ToString() _
                      , HttpContext.Current.Session("U_POSNAME").ToString() _
                      , HttpContext.Current.Session("U_POSNAME").ToString() _
                      , StrNull(HttpContext.Current.Session("U_ID")) _
                      , StrNull(frmitem("i7200_11__1")) _
                      , StrNull(frmitem("i7200_14__1")), useCache)

            If isErr Then
                ' Quotes are doubled in the company, POS and code values. In msg they become
                ' backticks, and msg is cut to 2500 characters to fit the insert.
                Dim strSQL As String = String.Format("Insert Into PORTALSynchLog(LogTime, CompanyId, POSID, OPType, Tbatch, ErrCode, ErrMsg) Values({0},'{1}','{2}', 'I',{3},'{4}','{5}')" _
                   , localsetting.SQLgetDate(), Replace(HttpContext.Current.Session("U_Company").ToString(), "'", "''") _
                   , Replace(HttpContext.Current.Session("U_POSNAME").ToString(), "'", "''"), batch _
                   , Replace(resCode, "'", "''"), Left(Replace(msg, "'", "`"), 2500))

                ' When APPLOCATION is "POS", the insert is not run directly. Instead its text is
                ' stored as a row in SQLLog.
                If getGlobalVar("APPLOCATION") = "POS" Then
                    RS.Open("Insert into SQLLog Values(-2, 'PORTAL', 'I', " & databasesys.SQLCharConvert(strSQL) & ", " & localsetting.SQLgetDate & ", 0)")
                Else
                    RS.Open(strSQL)
                End If

            End If

        Catch ex As Exception
            isErr = True
            msg = "@;" & "Lỗi PutDataPortal (TRValidation)!" & ex.ToString()
        End Try

    End Sub

    ''' <summary>
    ''' Sends one transaction with its product list to the portal by PUT with a bearer token. It
    ''' sets resCode to the reply code, or to "ERR" on an exception. Only "02-003-00" counts as
    ''' success, and then msg gets an informational text and isErr is left as it came in.
    ''' </summary>
    Public Sub PutPortal(ByRef RS As ADODB.Recordset _
                         , ByVal token As String _
                         , ByRef timeout As Integer _
                         , ByRef isErr As Boolean _
                         , ByRef resCode As String, ByRef msg As String _
                         , ByVal ContractNo As String, ByVal batch As Long _
                         , ByVal isEdit As Boolean, ByRef TrDate As Long _
                         , ByRef prdList As List(Of PProduct), ByRef log As String _
                         , ByVal custCode As String, ByVal cCode As String _
                         , ByVal posCode As String, ByVal posName As String _
                         , ByVal sysU As String _
                         , ByVal vehicleNo As String, ByVal driverNo As String _
                         , Optional useCache As Boolean = True)

        Try
            Dim strURL As String
            strURL = readSysParamOrCached(RS, "PORTAL_URL_PUTDATA", useCache)
            ' A timeout of zero or less is replaced from PORTAL_TIMEOUT, so callers without a
            ' login-supplied timeout can pass 0.
            If timeout <= 0 Then timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))

            Dim jORes As JObject
            Dim jOReq As JObject = New JObject
            jOReq.Add("transDate", TrDate)
            jOReq.Add("cCode", cCode)
            jOReq.Add("posCode", posCode)
            jOReq.Add("posName", posName)
            jOReq.Add("custCode", custCode)
            jOReq.Add("vehicleNo", vehicleNo)
            jOReq.Add("driverNo", driverNo)

            ' JToken.FromObject serializes every PProduct in the list as it stands, blank quota
            ' ids included.
            jOReq.Add("productList", JToken.FromObject(prdList))

            jOReq.Add("contractNo", StrNull(ContractNo))
            jOReq.Add("refId", batch)
            ' op is "U" for an edit and "I" for a new entry. refId carries the batch number so the
            ' portal record can be deleted later by DeleteDataPortal.
            jOReq.Add("op", StrNull(IIf(isEdit, "U", "I")))
            jOReq.Add("sysU", sysU)

            Dim res As String
            log &= "<br><textarea>" & strURL & ": " & jOReq.ToString() & "</textarea>"
            res = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.Put, strURL, jOReq.ToString(), WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json", timeout, Nothing)
            log &= "<br><textarea>" & res & "</textarea>"
            jORes = JObject.Parse(res)
            resCode = jORes.Property("code").Value.ToString()

            If resCode = "02-003-00" Then
                msg = "Code=" & resCode & ". Msg=" & jORes.Property("message").Value.ToString()

            Else
                isErr = True
                msg = "@;ErrCode=" & resCode & ". ErrMsg=" & _
                            jORes.Property("message").Value.ToString()
            End If

        Catch ex As Exception
            isErr = True
            resCode = "ERR"
            msg = "@;" & "Lỗi PutDataPortal (TRValidation)!" & ex.ToString()
        End Try

    End Sub

    ''' <summary>
    ''' Logs in and sends in one call for callers without a token. Any failure, at login or at the
    ''' send, is written to SQLLog as a PORTALSynchLog insert, with no APPLOCATION check.
    ''' </summary>
    Public Sub PutPortalWithAuthen(ByRef RS As ADODB.Recordset _
                         , ByRef isErr As Boolean, ByRef resCode As String _
                         , ByRef msg As String, ByVal ContractNo As String _
                         , ByVal batch As Long, ByVal isEdit As Boolean _
                         , ByRef TrDate As Long, ByRef prdList As List(Of PProduct) _
                         , ByRef log As String, ByVal custCode As String _
                         , ByVal cCode As String, ByVal posCode As String _
                         , ByVal posName As String, ByVal sysU As String _
                         , ByVal vehicleNo As String, ByVal driverNo As String _
                         , Optional useCache As Boolean = True)
        Try
            Dim timeout As Integer
            Dim token As String
            Dim strSQL As String

            token = GetTokenPortal(RS, timeout, isErr, msg, log, useCache)
            ' PutPortal runs only after a good login. If login fails, resCode keeps the caller's
            ' value and msg holds the login error.
            If (Not isErr) Then
                PutPortal(RS, token, timeout, isErr, resCode, msg, ContractNo, batch, isEdit, TrDate, prdList, log _
                              , custCode, cCode, posCode, posName, sysU, vehicleNo, driverNo, useCache)
            End If

            If isErr Then
                ' Here cCode and posCode fill the CompanyId and POSID columns, which PutDataPortal
                ' takes from the session instead.
                strSQL = String.Format("Insert Into PORTALSynchLog(LogTime, CompanyId, POSID, OPType, Tbatch, ErrCode, ErrMsg) Values({0},'{1}','{2}', 'I',{3},'{4}','{5}')" _
                   , localsetting.SQLgetDate(), Replace(cCode, "'", "''"), Replace(posCode, "'", "''"), batch _
                   , Replace(resCode, "'", "''"), Left(Replace(msg, "'", "`"), 2500))
                RS.Open("Insert into SQLLog Values(-2, 'PORTAL', 'I', " & databasesys.SQLCharConvert(strSQL) & ", " & localsetting.SQLgetDate & ", 0)")
            End If

        Catch ex As Exception
            isErr = True
            msg = "@;" & "Lỗi PutDataPortal (TRValidation)!" & ex.ToString()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the portal record for a batch with a bearer token. Success is code "02-004-00".
    ''' Nothing is written to log here.
    ''' </summary>
    Public Sub DeleteDataPortal(ByRef RS As ADODB.Recordset, ByVal token As String _
                             , ByRef timeout As Integer, ByRef isErr As Boolean _
                             , ByRef msg As String, ByVal batch As Long _
                             , Optional useCache As Boolean = True)

        Try

            Dim strURL As String
            strURL = readSysParamOrCached(RS, "PORTAL_URL_DELETEDATA", useCache)
            ' The URL parameter is a format string. For example, a value ending in "/{0}" with
            ' batch 123 becomes a URL ending in "/123".
            strURL = String.Format(strURL, batch)
            If timeout <= 0 Then timeout = CInt(readSysParamOrCached(RS, "PORTAL_TIMEOUT", useCache))

            Dim jORes As ResPortal
            Dim res As String

            ' The URL string is also passed as the request body of the DELETE.
            res = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.Delete _
                                                      , strURL, strURL, WebServiceUtility.AuthenticationSchemes.Bearer _
                                                      , token, "application/json", timeout, Nothing)
            jORes = JsonConvert.DeserializeObject(Of ResPortal)(res)

            If jORes.code = "02-004-00" Then
                msg = "Code=" & jORes.code & ". Msg=" & jORes.message
            Else
                isErr = True
                msg = "@;ErrCode=" & jORes.code & ". ErrMsg=" & _
                            jORes.message
            End If

        Catch ex As Exception
            isErr = True
            msg = "@;" & "Lỗi PutDataPortal (TRValidation)!" & ex.ToString()
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" without any check when creditarea is empty. Otherwise it gathers the customer,
    ''' its plxid and the form's product rows, and hands them to CheckCredit, returning that result.
    ''' </summary>
    Public Function BeforeUpdate_CheckCredit(ByRef RS As ADODB.Recordset, ByRef creditarea As String, ByRef TrDate As Long, _
                                   ByRef hashQuota As Hashtable,
                                   ByRef ContractNo As String, _
                                   ByRef log As String,
                                   ByVal CC As String,
                                   ByVal posName As String,
                                   ByVal vehicleNo As String,
                                   ByVal driverNo As String,
                                   Optional useCache As Boolean = True) As String

        Dim I As Integer
        Dim tmpK As String = ""
        Dim CustCode As String = ""
        If creditarea <> "" Then
            CustCode = ExtractCodePart(frmitem("src" & frmitem("elmCode1")))
            Dim frm As String = frmitem("elmCode1")
            ' GetSQLVal reads plxid from Customer for the code in the form, with quotes doubled in
            ' the code.
            Dim EndUserId As String = GetSQLVal(RS, localsetting.QryCheckRW(String.Format("Select plxid From Customer where C = '{0}'", Replace(CustCode, "'", "''"))))
            Dim ItemMaxRows As Integer = CInt(frmitem("waterMaxLines" & frm))
            Dim ItemCust As New List(Of PProduct)
            Dim prodList As New List(Of EProduct)

            For I = 1 To ItemMaxRows
                Try
                    If frmcell(frm, 0, I).Trim() = "" Then
                        Continue For
                    End If

                    ' Each row feeds two lists. PProduct gets Decimal values, while EProduct gets
                    ' the same cells as text with only the separators removed.
                    ItemCust.Add(New PProduct(ExtractCodePart(frmcell(frm, 0, I).Trim()) _
                                                              , CDec(CDblNull(RemNumSepr(frmcell(frm, 6, I).Trim))) _
                                                              , CDec(CDblNull(RemNumSepr(frmcell(frm, 7, I).Trim))) _
                                                              , CDec(CDblNull(RemNumSepr(frmcell(frm, 16, I).Trim)))))
                    prodList.Add(New EProduct(ExtractCodePart(frmcell(frm, 0, I).Trim()) _
                                                              , RemNumSepr(frmcell(frm, 6, I).Trim) _
                                                              , RemNumSepr(frmcell(frm, 7, I).Trim) _
                                                              , RemNumSepr(frmcell(frm, 16, I).Trim)))
                Catch ex As Exception
                    ' Unlike PutDataPortal, any failing row here just ends the loop. The rows read
                    ' before it still go to CheckCredit.
                    Exit For
                End Try
            Next

            tmpK = CheckCredit(RS, creditarea, TrDate, hashQuota, ContractNo, log, CC, posName, vehicleNo, driverNo, ItemCust, prodList, EndUserId, CustCode, useCache)
        End If

        Return tmpK
    End Function

End Module

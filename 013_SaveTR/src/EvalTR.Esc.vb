Imports System.Web
Imports BOSG

Partial Public Module EvalTR

    ''' <summary>
    ''' Integer style with the invariant culture accepts only an optional sign and digits, with
    ''' surrounding whitespace allowed. Anything else throws FormatException or OverflowException.
    ''' The value is re-emitted in canonical form, so " 0042" becomes "42" and can be placed in SQL
    ''' as a plain number.
    ''' </summary>
    Private Function SqlLong(ByVal v As String) As String
        Return Long.Parse(v, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns "" when the batch may be deleted, otherwise a "CODE^message;" string. Statements to
    ''' run afterwards build up in followupSQL. The type-specific cases and the WShift/SaleLog block
    ''' both run, and the final per-line WaterEval pass runs only if neither produced a message.
    ''' </summary>
    Public Function DeleteEval(ByRef RS As ADODB.Recordset, ByVal trtab As String,
                             ByVal trTypeCode As String, ByVal WShift As String,
                             ByVal batch As String, ByRef followupSQL As String) As String
        DeleteEval = ""

        ' An empty batch skips normalisation. A non-numeric batch throws here, before any query is
        ' built.
        If batch <> "" Then
            batch = SqlLong(batch)
        End If

        Select Case UCase(trTypeCode)
            Case "491"
                ' This case appends with &=, while the 8111/8118, PC1 and IVX cases assign,
                ' replacing anything already in followupSQL.
                followupSQL &= "Update WShift Set WStatus=0 Where I='" & Replace(WShift, "'", "''") & "'Œ¿"
            Case "8111", "8118"
                '********************************************************************************************************************
                '*** Xóa TR 8111 hoặc 8118 thì phải set lại trạng thái của tài sản theo dữ liệu khi lưu lại trước đó.
                '********************************************************************************************************************
                Dim savedAsset = "src8111"
                ' The asset code is taken from the form field named by savedAsset, and FAStatus is
                ' restored from SavedStatus for the asset with that code.
                followupSQL = "Update AssetParams Set FAStatus=SavedStatus Where A=(Select I From v_Assets Where C='" & _
                                Replace(mdef.ExtractCodePart(frmitem(savedAsset)), "'", "''") & "')Œ¿"
            Case "PC1"
                followupSQL = "Update Sysparams Set Sysvalue='1' Where C='TPRICE_CKG'Œ¿"
            Case "IVX"
                followupSQL = "Delete From IVXLinks Where IVB=" & batch & "Œ¿"
            Case "412"
                ' A 412 batch with lines joined to IVXLinks is refused. The first linked IVB value
                ' appears in the IVX_LOCKED message.
                RS.Open("Select IVXLinks.IVB From " & trtab & " TR Inner Join IVXLinks On TR.I=TRXI Where TR.B=" & batch)
                If Not RS.EOF Then
                    DeleteEval = "IVX_LOCKED^(IVX #" & RS.Fields(0).Value & ") Không cho phép xóa;"
                End If
                RS.Close()
        End Select

        If WShift <> "" Then

            ' The element code comes from elmCode1, or from elmCode2 for WS3. It drives both the
            ' InvLevel lookup and the U4 sum over this batch.
            Dim E = frmitem("elmCode1")
            If UCase(trTypeCode) = "WS3" Then
                E = frmitem("elmCode2")
            End If
            Dim sT As String
            sT = mdef.GetSQLVal(RS, "Select T2E.InvLevel From BOS.TT Inner Join BOS.T2E On TT.I=T2E.T Inner Join BOS.TTE On TTE.I=T2E.E WHere TT.C='" & Replace(UCase(trTypeCode), "'", "''") & "' And TTE.C='" & Replace(E, "'", "''") & "'")
            Dim cTgtV As String = mdef.GetSQLVal(RS, "Select Sum(Coalesce(U4,0)) From " & trtab & " Where E='" & Replace(E, "'", "''") & "' And B=" & batch)
            ' A blank sum, as when no rows match, counts as 0. Otherwise the text is converted to
            ' Integer, and only a positive total leads to the SaleLog checks below.
            Dim formerV As Integer = IIf(String.IsNullOrEmpty(cTgtV.Trim()), "0", cTgtV)

            ' The SaleLog check applies when the looked-up InvLevel is "3" or the type is WS3.
            If sT = "3" OrElse UCase(trTypeCode) = "WS3" Then

                If formerV > 0 Then
                    If UCase(trTypeCode) = "WS3" Then

                        ' For WS3, a SaleLog row with TrType 492 and LogType 9 for this shift
                        ' blocks deletion with SALELOG_492_EXIST. The shared logs are searched
                        ' only when no such row exists.
                        RS.Open("Select * From SaleLog Where TrType='492' And LogType=9 And WShift=" & SqlLong(WShift))
                        If RS.EOF Then
                            ' The recordset must be closed before it is reopened, because ADO
                            ' raises an error when Open is called on an open recordset.
                            If RS.State <> 0 Then
                                RS.Close()
                            End If

                            ' The batch is looked up together with the session company and POS in
                            ' both SaleLog and SaleLog_Prepare. A match in either table lets the
                            ' delete go ahead.
                            RS.Open(String.Format("Select ZaltalioRefId From SaleLog Where ZaltalioRefId = {0} And CC = '{1}' And Pos = {2} Union Select ZaltalioRefId From SaleLog_Prepare Where ZaltalioRefId = {0} And CC = '{1}' And Pos = {2};", batch, System.Web.HttpContext.Current.Session("U_Company"), System.Web.HttpContext.Current.Session("U_POS")))
                            If RS.EOF Then
                                DeleteEval = "SALELOG_NOT_EXIST^Không tìm thấy log trong bảng chung (SaleLog, SaleLog_Prepare);"
                            Else
                                ' followupSQL is replaced with two deletes, one per table, using
                                ' the same three keys as the lookup.
                                followupSQL = String.Format("Delete From SaleLog Where ZaltalioRefId = {0} And CC = '{1}' And Pos = {2}Œ¿" &
                                    "Delete From SaleLog_Prepare Where ZaltalioRefId = {0} And CC = '{1}' And Pos = {2}Œ¿", batch, System.Web.HttpContext.Current.Session("U_Company"), System.Web.HttpContext.Current.Session("U_POS"))
                            End If
                            If RS.State <> 0 Then
                                RS.Close()
                            End If
                        Else
                            DeleteEval = "SALELOG_492_EXIST^Log chệnh lệch đã được gắn vào 492 cuối ca;"
                        End If
                        ' The State test skips Close when the inner branch has already closed the
                        ' recordset.
                        If RS.State <> 0 Then
                            RS.Close()
                        End If
                    Else
                        ' For non-WS3 types only SaleLog is checked, and its delete is appended to
                        ' followupSQL rather than replacing it.
                        RS.Open(String.Format("Select ZaltalioRefId From SaleLog Where ZaltalioRefId = {0} And CC = '{1}' And Pos = {2};", batch, System.Web.HttpContext.Current.Session("U_Company"), System.Web.HttpContext.Current.Session("U_POS")))
                        If RS.EOF Then
                            DeleteEval = "SALELOG_NOT_EXIST^Không tìm thấy log trong bảng chung (SaleLog);"
                        Else
                            followupSQL &= String.Format("Delete From SaleLog Where ZaltalioRefId = {0} And CC = '{1}' And Pos = {2}Œ¿", batch, System.Web.HttpContext.Current.Session("U_Company"), System.Web.HttpContext.Current.Session("U_POS"))
                        End If
                        If RS.State <> 0 Then
                            RS.Close()
                        End If
                    End If
                End If
            End If

        End If

        If DeleteEval = "" Then
            'Polling Log by Batch + TranT
            Dim Tobj(,) As Object = Nothing
            Dim ret As Boolean
            ' Tobj is indexed (column, row): columns 0 to 3 are E, T, ET and WaterID, with -1
            ' standing for NULL. A False result is reported as "490^" plus the batch, so batch
            ' 1234 gives "490^1234;".
            ret = mdef.ADOGetRows(RS, "Select E, T, ET, Coalesce(WaterID, -1) From " & trtab & _
                            " Where B=" & batch, Tobj)

            If ret Then 'A batch had been executed successfully before
                Dim i As Integer
                ' Each stored line goes to WaterEval with its zero-based row index. The first
                ' non-empty result ends the loop and becomes the return value.
                For i = 0 To UBound(Tobj, 2)
                    DeleteEval = WaterEval(RS, -1, -1, trtab, trTypeCode,
                                            Tobj(0, i), Tobj(1, i), (Tobj(2, i)), Tobj(3, i),
                                            False, -1, -1,
                                            WShift, batch, i, 2, 2)
                    If DeleteEval <> "" Then
                        Exit For
                    End If
                Next
            Else
                DeleteEval = "490^" & batch & ";"
            End If
        End If
    End Function

    ''' <summary>
    ''' Caches each sysparam in Session under "SYSPARAMVAL_" plus its name. A value that reads as ""
    ''' never counts as cached, so it is fetched from the database on every call.
    ''' </summary>
    Public Function readSysParamCachedS(ByRef rs As ADODB.Recordset, ByRef param As String) As String
        Dim sysParKey = "SYSPARAMVAL_" & param

        If HttpContext.Current.Session(sysParKey) <> "" Then
            Return HttpContext.Current.Session(sysParKey)
        End If

        Dim ret = mdef.readsysparam(rs, param)
        HttpContext.Current.Session(sysParKey) = ret
        Return ret
    End Function

    ''' <summary>
    ''' Posts params as a UTF-8 form body and returns the whole response text. The request stream,
    ''' reader and response are closed in Finally blocks. A WebException, including a timeout after
    ''' TimeOut_ms milliseconds, is rethrown after any error response is closed.
    ''' </summary>
    Private Function ESC_FuncClient(ByRef url As String, ByRef params As String, ByRef TimeOut_ms As Integer) As String

        Dim request As System.Net.WebRequest
        Dim buffer() As Byte
        Dim p_stream As System.IO.Stream
        Dim response As System.Net.WebResponse
        Dim r_stream As System.IO.Stream
        Dim t_reader As System.IO.StreamReader
        Dim retstr As String

        request = System.Net.WebRequest.Create(url)
        buffer = System.Text.Encoding.UTF8.GetBytes(params)

        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength uses the encoded byte count, so multi-byte characters in params are sized
        ' correctly.
        request.ContentLength = buffer.Length
        request.Timeout = TimeOut_ms

        p_stream = request.GetRequestStream()
        Try
            p_stream.Write(buffer, 0, buffer.Length)
        Finally
            p_stream.Close()
        End Try

        Try
            response = request.GetResponse()
        Catch ex As System.Net.WebException
            If ex.Response IsNot Nothing Then ex.Response.Close()
            Throw
        End Try

        Try
            r_stream = response.GetResponseStream()
            t_reader = New System.IO.StreamReader(r_stream)
            Try
                retstr = t_reader.ReadToEnd()
            Finally
                t_reader.Close()
            End Try

            r_stream.Close()
        Finally
            response.Close()
        End Try

        request = Nothing
        response = Nothing

        Return retstr

    End Function

    ''' <summary>
    ''' Returns the lowercase hex MD5 of the UTF-8 bytes of str. "x2" gives two digits per byte, so
    ''' the 16-byte hash becomes 32 characters.
    ''' </summary>
    Public Function Md5HashGen(ByVal str As String) As String
        Dim objMD5 = System.Security.Cryptography.MD5.Create()
        Dim ByteSourceText As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
        Dim ByteHash As Byte() = objMD5.ComputeHash(ByteSourceText)
        Dim res = New System.Text.StringBuilder

        For i As Integer = 0 To ByteHash.Length - 1
            res.Append(ByteHash(i).ToString("x2"))
        Next

        Md5HashGen = res.ToString
        res = Nothing
    End Function

    ''' <summary>
    ''' Builds the parameter prefix sent with every call: company, POS name, TKSK, and the cached
    ''' ESC_AR_CLEAR_MODE. TKSK is the MD5 of the POS name and the POS row's K1 joined by "_". The
    ''' values are concatenated without URL encoding.
    ''' </summary>
    Public Function ESC_GetStdParams(ByRef RS As ADODB.Recordset) As String

        RS.Open("Select K1 From POS Where I=" & HttpContext.Current.Session("U_POS"))
        Dim pos_glsk As String = RS.Fields(0).Value
        RS.Close()

        Dim AR_ClearMode = readSysParamCachedS(RS, "ESC_AR_CLEAR_MODE")
        Return "COMPANYID=" & HttpContext.Current.Session("U_Company") & "&POSID=" & HttpContext.Current.Session("U_POSNAME") & "&TKSK=" & Md5HashGen(HttpContext.Current.Session("U_POSNAME") & "_" & pos_glsk) & "&ESC_AR_CLEAR_MODE=" & AR_ClearMode

    End Function

    ''' <summary>
    ''' Returns the text between retToken and the next "$" after it. Anything after that "$" goes to
    ''' retMsg, with tabs turned to spaces, CRLFs removed and the result trimmed. For example,
    ''' "$ERR101$Bad input" with "$ERR" gives st=1 and ed=8, so the result is Mid(r,5,3)="101" and
    ''' retMsg is "Bad input".
    ''' </summary>
    Private Function ERR_ResultParse(ByRef r As String, ByRef retToken As String, ByRef retMsg As String) As String
        Dim st As String
        Dim ed As String

        st = InStr(r, retToken)
        ed = InStr(st + Len(retToken), r, "$", vbTextCompare)
        ERR_ResultParse = Mid(r, st + Len(retToken), ed - st - Len(retToken))
        If Len(r) > ed Then
            retMsg = Right(r, Len(r) - ed)
            retMsg = Replace(retMsg, vbTab, " ")
            retMsg = Replace(retMsg, vbCrLf, "")
            retMsg = Trim(retMsg)
        Else
            retMsg = ""
        End If
    End Function

    Private Function ESC_ERRParse(ByRef r As String, ByRef errMsg As String) As String
        ESC_ERRParse = ERR_ResultParse(r, "$ERR", errMsg)
    End Function

    Private Function ESC_OKParse(ByVal r As String) As String
        ' The literal passed as retMsg receives the trailing text, which is then discarded.
        ESC_OKParse = ERR_ResultParse(r, "$OK:", "")
    End Function

    ''' <summary>
    ''' A response containing "$ERR" anywhere is an error, and any other response has its "$OK:"
    ''' payload put in retResult. Any exception from the HTTP call is reported as ErrCode "408" with
    ''' the full exception text. isError is only ever set, never cleared.
    ''' </summary>
    Public Sub ESC_FuncParse(ByRef url As String, ByRef TOut As Integer, ByRef Params As String,
            ByRef isError As Boolean, ByRef ErrCode As String, ByRef errMsg As String, ByRef retResult As String)

        Dim ret As String

        Try
            ret = ESC_FuncClient(url, Params, TOut)

            'Parse error information
            If InStr(ret, "$ERR") Then
                isError = True
                ErrCode = ESC_ERRParse(ret, errMsg)
            Else
                retResult = ESC_OKParse(ret)
            End If
        Catch ex As Exception
            isError = True
            ErrCode = "408"
            errMsg = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Runs an ESC call in two steps. First it obtains an MKSK value once, by a call carrying only
    ''' the standard parameters. Then it sends the caller's Params with the standard parameters and
    ''' MKSK. The final call's timeout is ESC_BTIMEOUT times TOutAdj, so 30000 ms times 2 gives
    ''' 60000 ms.
    ''' </summary>
    Public Sub ESC_Func(ByRef RS As ADODB.Recordset, ByRef Params As String,
            ByRef isError As Boolean, ByRef ErrCode As String, ByRef errMsg As String, ByRef retResult As String,
            ByRef TOutAdj As Integer)


        Dim ESC_URL As String
        Dim ESC_TIME_OUT As Integer
        Dim stdParms As String

        ESC_URL = readSysParamCachedS(RS, "ESC_URL")
        ESC_TIME_OUT = readSysParamCachedS(RS, "ESC_BTIMEOUT")

        stdParms = ESC_GetStdParams(RS)
        ' The session key is the POS id plus "_MKSK", so each POS keeps its own value. If the
        ' first call fails, the sub returns without the real request and leaves the error in the
        ' ByRef outputs.
        If HttpContext.Current.Session(HttpContext.Current.Session("U_POS") & "_MKSK") = "" Then

            Dim mksk As String = ""

            ESC_FuncParse(ESC_URL, ESC_TIME_OUT, stdParms, isError, ErrCode, errMsg, mksk)
            If isError Then
                Exit Sub
            Else
                HttpContext.Current.Session(HttpContext.Current.Session("U_POS") & "_MKSK") = mksk
            End If
        End If
        stdParms = stdParms & "&MKSK=" & HttpContext.Current.Session(HttpContext.Current.Session("U_POS") & "_MKSK")

        ' Params is ByRef, so the caller sees the added leading "&".
        If Left(Params, 1) <> "&" Then
            Params = "&" & Params
        End If

        stdParms = stdParms & Params

        ESC_FuncParse(ESC_URL, (ESC_TIME_OUT * TOutAdj), stdParms, isError, ErrCode, errMsg, retResult)

    End Sub

    ''' <summary>
    ''' Sends one batch's ET=1 lines to url as OPNAME=T. If no line matches, nothing is sent and no
    ''' error is set. isError must come in as False, because True suppresses the send.
    ''' </summary>
    Public Sub ESC_SendT(ByRef RS As ADODB.Recordset, ByRef TrTab As String, ByRef url As String,
            ByRef TOut As Integer, ByRef StdParams As String, ByRef OpType As String, ByRef Is_GLStyle As Boolean, ByRef Batch As Long,
           ByRef isError As Boolean, ByRef ErrCode As String, ByRef errMsg As String, ByRef debugParams As String)

        ' Cust and CArea are filled from index 1. When full they are doubled, so the 201st line
        ' grows them to an upper bound of 402.
        Dim Cust(200) As String
        Dim CArea(200) As String

        Dim j As Integer
        Dim iI As String = ""
        ' Builds "i1,i2,…," for c_MaxTR_i columns. With 3 columns the text is "i1,i2,i3,", which
        ' sits directly before "Amt" in the select list.
        For j = 1 To c_MaxTR_i
            iI = iI & "i" & j & ","
        Next

        If Is_GLStyle Then

            ' GL style unites two sets of lines limited to AreaScope=1 credit areas. Dir=-1 lines
            ' match on SrcClass and take srcID as the customer, and Dir=1 lines match on
            ' WaterClass and take waterID. UNION also drops duplicate rows.
            RS.Open("Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,srcID As Cust," & iI & _
                "Amt,DispAmt,dstId From " & TrTab & " TR Inner Join MD.CreditArea On SrcClass=CreditArea.CAcct Where B=" & Batch & _
                " And ET=1 And Dir=-1 And AreaScope=1" & _
                " UNION Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,waterID As Cust," & iI & _
                "Amt,DispAmt,dstId From " & TrTab & " TR Inner Join MD.CreditArea On WaterClass=CreditArea.CAcct Where B=" & Batch & _
                " And ET=1 And Dir=1 And AreaScope=1 ")
        Else

            ' Non-GL style takes the customer from SrcID and the area from i9. It keeps lines
            ' whose i9 is an AreaScope=1 credit area, plus every E423 line.
            RS.Open("Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,SrcID As Cust,i9 As CArea, waterID," & iI & _
                "Amt,DispAmt,dstId From " & TrTab & " TR Where B=" & Batch & " And ET=1 " & _
                "And (i9 In (Select I From MD.CreditArea Where AreaScope=1) Or TR.T='E423')")
        End If

        If RS.EOF Then
            RS.Close()
            Exit Sub
        End If

        Dim j2 As Integer
        Dim TC As String
        Dim [CDate] As String
        Dim dstId As String
        ' dstId, TC and the date come from the first row only and apply to the whole batch.
        dstId = RS.Fields("dstID").Value

        Dim Params As String
        Params = "&OPNAME=T&OPTYPE=" & OpType
        TC = RS.Fields("T").Value
        [CDate] = RS.Fields("D").Value
        ' Header values are URL-encoded, but line values are not. Each line becomes
        ' I;customer;area;RefI;waterID;i1;…;Amt;DispAmt, with waterID left empty for GL style, and
        ' lines are joined by "||".
        Params = Params & "&TranB=" & Batch & "&TranD=" & HttpUtility.UrlEncode([CDate]) & "&TCode=" & HttpUtility.UrlEncode(TC) & _
            "&TranTT=" & HttpUtility.UrlEncode("" & RS.Fields("TT").Value) & "&TranN=" & HttpUtility.UrlEncode("" & RS.Fields("N").Value) & "&SysV=" & HttpUtility.UrlEncode("" & RS.Fields("SysV").Value) & "&SysD=" & HttpUtility.UrlEncode("" & RS.Fields("SysD").Value) & _
            "&TranLines="
        Do Until RS.EOF
            j2 = j2 + 1
            If j2 > UBound(Cust) Then
                ReDim Preserve Cust(j2 * 2)
                ReDim Preserve CArea(j2 * 2)
            End If
            Cust(j2) = RS.Fields("Cust").Value
            CArea(j2) = mdef.CDblNull(RS.Fields("CArea").Value)

            Params = Params & RS.Fields("I").Value & ";" & Cust(j2) & ";" & CArea(j2) & ";" & RS.Fields("RefI").Value & ";"
            If Not Is_GLStyle Then
                Params = Params & RS.Fields("waterID").Value
            End If
            Params = Params & ";"
            For j = 1 To c_MaxTR_i
                Params = Params & RS.Fields("I" & j).Value & ";"
            Next j
            Params = Params & RS.Fields("Amt").Value & ";" & RS.Fields("DispAmt").Value & "||"

            RS.MoveNext()
        Loop
        RS.Close()

        ' Cuts the trailing "||". At least one line was read, since EOF was checked above.
        Params = Left(Params, Len(Params) - 2)

        ' The contract check is skipped for E423 and for GL style. Only the first line's customer
        ' and area are checked. Adding 86399, one second short of a day, to DateTo lets a date
        ' late on the last day still match, provided dates count in seconds.
        If TC <> c_TCode_E423 Then
            If Not Is_GLStyle Then
                RS.Open("Select I As OrderI, CreditI, AR_ClearMode From v_Cust2POS Cust2POS Where DateFrom<=" & [CDate] & " And DateTo+86399>=" & [CDate] & " And Cust2POS.Role=" & CArea(1) & " And Cust2POS.POS=" & dstId & " And Cust='" & Replace(Cust(1), "'", "''") & "'")
                If Not RS.EOF Then
                    Params = Params & "&OrderI=" & RS.Fields("OrderI").Value & "&CreditI=" & RS.Fields("CreditI").Value
                Else
                    ' Error 101 is set here, and no request is sent.
                    isError = True
                    ErrCode = "101"
                    errMsg = "Khách không có hợp đồng hiệu lực"
                End If
                RS.Close()
            End If
        End If


        If Not isError Then
            ' retResult is given a literal, so the success payload is discarded. debugParams is
            ' set only when a request was attempted.
            ESC_FuncParse(url, TOut, (StdParams & Params), isError, ErrCode, errMsg, "")
            debugParams = StdParams & Params
        End If

    End Sub

    ''' <summary>
    ''' Uses the same session keys as readSysParamCachedS but reads through readSysparamNotMdef.
    ''' useCache=False bypasses the session and does not update it. A NULL value is stored as
    ''' Nothing, which compares equal to "", so it is read again on every call.
    ''' </summary>
    Public Function readSysParamOrCached(ByRef rs As ADODB.Recordset, ByRef param As String, ByVal useCache As Boolean) As String

        If Not useCache Then Return readSysparamNotMdef(rs, param)

        Dim sysParKey = "SYSPARAMVAL_" & param

        If HttpContext.Current.Session(sysParKey) <> "" Then
            Return HttpContext.Current.Session(sysParKey)
        End If

        Dim ret = readSysparamNotMdef(rs, param)
        HttpContext.Current.Session(sysParKey) = ret
        Return ret
    End Function

End Module

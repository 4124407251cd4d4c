' Builds credit-check requests and pushes transaction batches to an external sync service.
' CheckCredit sends a JSON body to ESC_CustARCheck first and calls PortalCheck only if that
' returns no message, so the first non-empty message wins. PutESC reads the POS codes, builds a
' query string, calls ESC_FuncParse to obtain MKSK, then calls ESC_SendT with it. When PutESC
' fails, it writes the failure to ESCSynchLog directly, or queues the insert through SQLLog when
' running at POS. PProduct and EProduct carry the line data that is serialized into the two credit
' requests.
Imports System.Web
Imports System.Web.Security


Partial Public Module EvalTR

    ''' <summary>
    ''' Returns an empty string when the check passes or when creditarea is empty, because in that
    ''' case no check runs at all.
    ''' </summary>
    Public Function CheckCredit(ByRef RS As ADODB.Recordset, ByRef creditarea As String, ByRef TrDate As Int64, ByRef hashQuota As Hashtable, ByRef ContractNo As String, ByRef log As String, CC As String, posName As String, vehicleNo As String, driverNo As String, portal_prdList As List(Of EvalTR.PProduct), esc_prdList As List(Of EvalTR.EProduct), britetorId As String, custCode As String, Optional useCache As Boolean = True) As String
        Dim ESC_Err As String = ""
        If creditarea <> "" Then
            '-----Bổ xung phần check hạn mức với ngân hàng-----
            Dim authUsr As String = readSysParamOrCached(RS, "ESC_AUTH_USR", useCache)
            Dim authPwd As String = readSysParamOrCached(RS, "ESC_AUTH_PWD", useCache)
            Dim pbody = New Newtonsoft.Json.Linq.JObject
            pbody.Add("authUsr", authUsr)
            pbody.Add("AuthPwd", authPwd)
            pbody.Add("PLXID", britetorId)
            pbody.Add("CompanyCode", CC)
            pbody.Add("POSCode", posName)
            pbody.Add("TRXDate", TrDate.ToString)
            pbody.Add("CreditArea", creditarea)
            ' JToken.FromObject serializes the public EProduct fields, so TRXLines entries carry
            ' keys named after those fields.
            pbody.Add("TRXLines", Newtonsoft.Json.Linq.JToken.FromObject(esc_prdList))
            ESC_Err = ESC_CustARCheck(RS, pbody.ToString(Newtonsoft.Json.Formatting.None), ContractNo, log, useCache)
            ' The portal check runs only after the bank check comes back empty, so a bank error
            ' skips it.
            If String.IsNullOrEmpty(ESC_Err) Then

                Dim j = New Newtonsoft.Json.Linq.JObject
                j.Add("transDate", TrDate) 'trx date in yyyyMMdd format
                j.Add("cCode", CC)
                j.Add("posCode", posName)
                j.Add("custCode", custCode)
                j.Add("vehicleNo", vehicleNo)
                j.Add("driverNo", driverNo)
                ' ContractNo is passed ByRef to ESC_CustARCheck before this line, so any value
                ' that call assigns is what goes into the portal request.
                j.Add("contractNo", BOSG.mdef.StrNull(ContractNo))
                j.Add("productList", Newtonsoft.Json.Linq.JToken.FromObject(portal_prdList))

                ESC_Err = PortalCheck(RS, j, hashQuota, log, useCache)
            End If

        End If
        Return ESC_Err
    End Function
    ''' <summary>
    ''' Returns an empty string on success; ESC_Error, ESC_ErrCode and ESC_ErrMsg are also outputs
    ''' that the called ESC routines set.
    ''' </summary>
    Public Function PutESC(ByRef RS As ADODB.Recordset, posId As String, ccId As String, ByRef ESC_Error As Boolean, ByRef ESC_ErrCode As String, ByRef ESC_ErrMsg As String, isEdit As Boolean, TType As String, Batch As Int64, Optional useCache As Boolean = True) As String

        Dim URL_Service As String, ESC_ReqParam As String, Act As String, USKSK As String, MKSK As String = "", ESC_BTIMEOUT As Int32
        Dim gboTrans_posName As String, gboTrans_cCode As String, ESC_AR_CLEAR_MODE As String, T2011 As Boolean
        ' Column 0 is read as the company code and column 1 as the POS name; a non-numeric posId
        ' makes CLng throw before any query runs.
        RS.Open("Select K1, C From POS Where I=" & CLng(posId))
        gboTrans_cCode = RS(0).Value
        gboTrans_posName = RS(1).Value
        RS.Close()
        ESC_AR_CLEAR_MODE = readSysParamOrCached(RS, "ESC_AR_CLEAR_MODE", useCache)
        ' TKSK is the MD5 of posName and cCode joined by an underscore; for example, POS "P1" with
        ' code "C1" hashes "P1_C1".
        ESC_ReqParam = "COMPANYID=" & ccId & "&POSID=" & gboTrans_posName & "&TKSK=" & Md5HashGen(gboTrans_posName & "_" & gboTrans_cCode) & "&" & "ESC_AR_CLEAR_MODE=" & ESC_AR_CLEAR_MODE
        URL_Service = readSysParamOrCached(RS, "ESC_URL", useCache)
        ESC_BTIMEOUT = readSysParamOrCached(RS, "ESC_BTIMEOUT", useCache)

        ' MKSK starts empty and is filled here; the send below appends it to the request.
        ESC_FuncParse(URL_Service, ESC_BTIMEOUT, ESC_ReqParam, ESC_Error, ESC_ErrCode, ESC_ErrMsg, MKSK)
        Act = IIf(isEdit, "U", "I")

        If Not ESC_Error Then
            ' Wrapping both sides in commas forces whole-token matches, so TType "1" against
            ' "10,11" checks ",10,11," for ",1," and gives False.
            T2011 = InStr("," & readSysParamOrCached(RS, "ESC_GL_TCODES", useCache) & ",", "," & TType & ",") > 0
            Try
                ' The send timeout is twice the configured value.
                ESC_SendT(RS, "T2011", URL_Service, ESC_BTIMEOUT * 2, ESC_ReqParam & "&MKSK=" & MKSK, Act, T2011, Batch, ESC_Error, ESC_ErrCode, ESC_ErrMsg, "")
            Catch
                ' An exception only sets the flag; ESC_ErrCode and ESC_ErrMsg keep whatever values
                ' they already had.
                ESC_Error = True
            End Try
        End If

        If ESC_Error = True Then
            ' Single quotes are doubled in the code fields, while the message swaps them for
            ' backticks and is cut to 1800 characters.
            Dim insESCLogQuery As String = "Insert Into ESCSynchLog Values(" & JALBEZA.localsetting.SQLgetDate & ", '" & Replace(ccId, "'", "''") & "', '" & Replace(gboTrans_posName, "'", "''") _
                & "', 'T','" & Act & "'," & Batch & ",'" & Replace(ESC_ErrCode, "'", "''") _
                & "','" & Microsoft.VisualBasic.Left(Replace(ESC_ErrMsg, "'", "`"), 1800) & "')"
            If BOSG.mdef.getGlobalVar("APPLOCATION") = "POS" Then
                ' At POS, the insert statement is stored as text in SQLLog instead of being
                ' executed here.
                RS.Open("Insert into SQLLog Values(-2, 'ESC', 'I', " & JALBEZA.databasesys.SQLCharConvert(insESCLogQuery) & ", " & JALBEZA.localsetting.SQLgetDate & ", 0)")
            Else
                RS.Open(insESCLogQuery)
            End If
            ' The state check is needed because an insert may leave the recordset closed.
            If RS.State <> 0 Then RS.Close()
            Return "Không kết nối được với trung tâm dữ liệu! /Error = " & ESC_ErrCode & " /" & ESC_ErrMsg
        End If

        Return ""
    End Function

    Class ResPortal
        Public code As String
        Public message As String
        Public data As Newtonsoft.Json.Linq.JObject
    End Class
    Class PProduct
        Sub New(pCode As String, pName As String, quantity As Decimal, gia As Decimal, amt As Decimal, quota As Int64)
            Me.quotaId = quota
            Me.productCode = pCode
            Me.productName = pName
            Me.qty = quantity
            Me.price = gia
            Me.amount = amt
        End Sub
        ''' <summary>
        ''' This overload leaves quotaId at 0 and productName as Nothing.
        ''' </summary>
        Sub New(pCode As String, quantity As Decimal, gia As Decimal, amt As Decimal)
            Me.productCode = pCode
            Me.qty = quantity
            Me.price = gia
            Me.amount = amt
        End Sub
        Sub New()

        End Sub
        Public quotaId As Int64
        Public productCode As String
        Public productName As String
        Public qty As Decimal
        Public price As Decimal
        Public amount As Decimal
        Public quotaCheck As Boolean
    End Class
    ''' <summary>
    ''' All EProduct values are strings, so quantities and amounts are serialized as text in
    ''' TRXLines.
    ''' </summary>
    Class EProduct
        Sub New(pCode As String, quantity As String, gia As String, amt As String)
            Me.ProductCode = pCode
            Me.Qty = quantity
            Me.Price = gia
            Me.SubTotal = amt
        End Sub
        Public ProductCode As String
        Public Qty As String
        Public Price As String
        Public SubTotal As String
    End Class
End Module

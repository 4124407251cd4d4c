Imports System.Web
Imports System.Text
Imports JALBEZA.localsetting
Imports BOSG.mdef
Imports ADODB

''' <summary>
''' Runs credit checks for a customer's purchase at a point of sale. A constructor parses the
''' request string into the product arrays and sets up the connection, POS and customer state.
''' mCreditCheck then runs the amount, due-date and quantity checks, either as SQL or as remote
''' ESC_Func calls, and writes a JSON reply. Close releases the connection. Call them in that order,
''' because mCreditCheck relies on RS, POSI, CustomerID and TRXAmt being set.
''' </summary>
Public Class clsCustCredit
    ''' <summary>
    ''' Zero means no failure so far. Each stage sets a negative code, and later stages run only
    ''' while it is still zero. The final value is handed back through creditCheckErrCode.
    ''' </summary>
    Dim errCode As Integer
    Dim inputStr As String
    ''' <summary>
    ''' Product arrays are filled from index 1 upward, so index 0 is never used. Declared with upper
    ''' bound 50, they hold at most 50 products.
    ''' </summary>
    Dim ProductCnt As Integer
    Dim Products(50) As String
    Dim Qtys(50) As Double
    Dim Subtotals(50) As Double
    Dim Conn As ADODB.Connection
    Dim RS As ADODB.Recordset
    Dim ESC_StdParams As String
    ''' <summary>
    ''' True only when the second constructor is used. It routes ESC calls to EvalTR.ESC_Func,
    ''' matches customers on column C instead of PLXID, and stops Close from touching Conn.
    ''' </summary>
    Dim invokeByZALTALIO As Boolean
    Dim POSI As String
    Dim CustomerID As String
    Dim TRXAmt As Double
    Dim TrTab As String
    Dim isEditSql As String

    ''' <summary>
    ''' Stays empty until the first non-ZALTALIO ESC_Func call. That call fills MKSK, url and
    ''' BaseTimeOut once for later calls.
    ''' </summary>
    Dim MKSK As String
    Dim url As String
    Dim BaseTimeOut As Integer

    ''' <summary>
    ''' Finds the first "[" and the next "]" and passes the text between them to buildProductList. A
    ''' "]" that is the very last character is not accepted, and then no products are read.
    ''' </summary>
    Private Sub inputStrParse()
        Dim i1seg As Integer
        Dim i2seg As Integer

        i1seg = 1
        While i1seg < Len(inputStr) AndAlso Mid(inputStr, i1seg, 1) <> "["
            i1seg = i1seg + 1
        End While
        i2seg = i1seg + 1
        While i2seg < Len(inputStr) AndAlso Mid(inputStr, i2seg, 1) <> "]"
            i2seg = i2seg + 1
        End While
        If i2seg < Len(inputStr) Then
            buildProductList(Mid(inputStr, i1seg + 1, i2seg - i1seg - 1), 1)
        End If
    End Sub

    ''' <summary>
    ''' Recursive: from position i1 it skips to the next "{", scans to the next "}", parses that
    ''' slice as one product, then recurses just past the "}". Nested braces are not tracked, so the
    ''' first "}" ends the object.
    ''' </summary>
    Private Sub buildProductList(ByRef Str As String, ByVal i1 As String)
        Dim iE As String

        Dim ClRE As Boolean

        ClRE = False

        ' When no "{" remains, i1 stops at Len(Str), the "}" scan starts past the end, ClRE stays
        ' False and the recursion stops.
        While i1 < Len(Str) AndAlso Mid(Str, i1, 1) <> "{"
            i1 = i1 + 1
        End While
        iE = i1 + 1
        While iE <= Len(Str)
            If Mid(Str, iE, 1) = "}" Then
                ClRE = True
                Exit While
            End If
            iE = iE + 1
        End While

        If ClRE Then
            buildProduct(Mid(Str, i1 + 1, iE - i1 - 1))
            buildProductList(Str, iE + 1)
        End If
    End Sub

    Private Sub buildProduct(ByRef Str As String)
        ' The count is incremented before storing, so the first product lands at index 1. If Qty
        ' or SubTotal fails to convert, errCode becomes -101, but the product code and count are
        ' kept.
        ProductCnt = ProductCnt + 1
        Products(ProductCnt) = getinputVar("ProductCode", Str)
        Try
            Qtys(ProductCnt) = getinputVar("Qty", Str)
            Subtotals(ProductCnt) = getinputVar("SubTotal", Str)
        Catch ex As Exception
            errCode = -101
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive search for the quoted key. The value is assumed to start two characters
    ''' after the key, skipping the colon and opening quote, and to run to the next quote. For
    ''' "Qty":"2.5" the key "Qty" with quotes has length 5, so the start is 1+5+2=8, the quote is
    ''' found at 11, and the length is 11-1-5-2=3, giving 2.5. Whitespace around the colon breaks
    ''' this offset. A missing key returns "".
    ''' </summary>
    Private Function getinputVar(ByVal varName As String, ByRef Str As String) As String
        Dim iPS, iPE As Integer

        Dim Rsl As String

        varName = """" & varName & """"
        iPS = InStr(1, Str, varName, vbTextCompare)
        If iPS > 0 Then
            iPE = iPS + Len(varName) + 2
            While iPE < Len(Str) AndAlso Mid(Str, iPE, 1) <> """"
                iPE = iPE + 1
            End While
            If iPE > iPS Then
                Rsl = Mid(Str, iPS + Len(varName) + 2, iPE - iPS - Len(varName) - 2)
                Return Rsl
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Searches the whole request, so a key that also appears inside a product object is matched at
    ''' whichever occurrence comes first.
    ''' </summary>
    Private Function getinputVar(ByVal varName As String) As String
        Return getinputVar(varName, inputStr)
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a single-quoted SQL literal.
    ''' </summary>
    Private Function SqlStr(ByVal Val As String) As String
        Return Replace(Val, "'", "''")
    End Function

    ''' <summary>
    ''' Builds "Var":"Val" with no escaping of quotes inside Val.
    ''' </summary>
    Private Function bJSon2(ByRef Var As String, ByRef Val As String) As String
        Return """" & Var & """:""" & Val & """"
    End Function

    ''' <summary>
    ''' In ZALTALIO mode the call is delegated unchanged. Otherwise the first call reads ESC_URL and
    ''' ESC_BTIMEOUT. It then uses ESC_FuncParse with the standard parameters to obtain MKSK, which
    ''' is appended to ESC_StdParams for every later request.
    ''' </summary>
    Private Sub ESC_Func(ByRef RS As ADODB.Recordset, ByRef Params As String, ByRef isError As Boolean, ByRef retErrCode As String, ByRef errMsg As String, ByRef retResult As String, ByRef TOutAdj As Integer)
        If invokeByZALTALIO Then
            EvalTR.ESC_Func(RS, Params, isError, retErrCode, errMsg, retResult, TOutAdj)
        Else
            If MKSK = "" Then
                url = readSysParamCachedS(RS, "ESC_URL")
                BaseTimeOut = readSysParamCachedS(RS, "ESC_BTIMEOUT")
                ESC_FuncParse(url, BaseTimeOut, ESC_StdParams, isError, retErrCode, errMsg, MKSK)
                ESC_StdParams = ESC_StdParams & "&MKSK=" & MKSK
            End If
            If Not isError Then
                ' The timeout scales by TOutAdj, for example a base of 30 with TOutAdj 2 gives 60.
                ' An "&" is inserted only when Params does not already start with one, so
                ' "OPNAME=X" becomes "...&MKSK=...&OPNAME=X".
                ESC_FuncParse(url, BaseTimeOut * TOutAdj, ESC_StdParams & IIf(Left(Params, 1) = "&", "", "&") & Params, isError, retErrCode, errMsg, retResult)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Standalone path: parse the request, open the company database, check portal credentials,
    ''' resolve the POS and build ESC_StdParams. Customer, amount and table setup run even when
    ''' errCode is already nonzero.
    ''' </summary>
    Public Sub New(ByRef inputStr As String)
        Dim CompG1 As String
        Dim iP As Integer

        Dim AuthUsr, AuthPwd As String
        Dim POSC As String
        Dim K1 As String


        Me.inputStr = inputStr

        ' An empty request gives -3. Any exception while parsing gives -5.
        If Len(inputStr) <= 0 Then
            errCode = -3
        Else
            Try
                Call inputStrParse()
            Catch ex As Exception
                errCode = -5
            End Try
        End If
        CompG1 = getinputVar("CompanyCode")
        POSC = getinputVar("POSCode")

        If errCode = 0 Then
            Try
                ' A failure here gives -96, which Close checks to avoid closing a connection that
                ' never opened.
                OpenDBUSR(Conn, CompG1)
            Catch ex As Exception
                errCode = -96
            End Try
        End If

        If errCode = 0 Then
            K1 = ""

            RS = New ADODB.Recordset
            RS.ActiveConnection = Conn
            AuthUsr = readsysparam(RS, "ESC_PortalUsr")
            AuthPwd = readsysparam(RS, "ESC_PortalPwd")

            ' Both supplied credentials must equal the ESC_PortalUsr and ESC_PortalPwd system
            ' parameters, otherwise the result is -1 and the POS lookup is skipped.
            If getinputVar("authUsr") <> AuthUsr OrElse getinputVar("AuthPwd") <> AuthPwd Then
                errCode = -1
            Else
                ' Looks up the POS by its code. No row gives -2. POSI is used in every later POS
                ' filter.
                RS.Open("Select I, K1 From POS Where C='" & SqlStr(POSC) & "'")
                If RS.EOF Then
                    errCode = -2
                Else
                    POSI = RS.Fields(0).Value
                    K1 = RS.Fields(1).Value
                End If

                RS.Close()

                If errCode = 0 Then
                    ' TKSK is the MD5 of the POS code, "_" and the K1 value. This string is the
                    ' base of every non-ZALTALIO ESC request.
                    ESC_StdParams = "COMPANYID=" & CompG1 & "&POSID=" & POSC & "&TKSK=" & Md5HashGen(POSC & "_" & K1)
                End If
            End If
        End If

        CustomerID = getinputVar("PLXID")
        ' The transaction amount is the sum of all product subtotals, converted from their parsed
        ' strings.
        For iP = 1 To ProductCnt
            TRXAmt = TRXAmt + Subtotals(iP)
        Next
        ' Transaction table name is "T" plus the session's DBYEAR, or a fixed fallback when that
        ' is empty. mCreditCheck derives the GL table by replacing every "T" in this name with
        ' "GL".
        TrTab = "T" & IIf(HttpContext.Current.Session("DBYEAR") <> "", HttpContext.Current.Session("DBYEAR"), "2011")
        invokeByZALTALIO = False
    End Sub

    ''' <summary>
    ''' Embedded path: the caller supplies an open recordset, POS id, customer code, amount, table
    ''' name and extra SQL filter. No connection is opened, no credentials are checked and TRXAmt is
    ''' not recomputed from the products. Only the request string is parsed.
    ''' </summary>
    Public Sub New(ByRef inputStr As String, ByRef RS As ADODB.Recordset, ByRef POSI As String, ByRef CustomerC As String, ByRef TRXAmt As Double, ByRef TrTab As String, ByRef isEditSql As String)
        Me.inputStr = inputStr
        Me.RS = RS
        Me.POSI = POSI
        Me.CustomerID = CustomerC
        Me.TRXAmt = TRXAmt
        Me.TrTab = TrTab
        Me.isEditSql = isEditSql
        invokeByZALTALIO = True

        ' Same empty-input and parse-failure codes as the standalone constructor.
        If Len(inputStr) <= 0 Then
            errCode = -3
        Else
            Try
                Call inputStrParse()
            Catch ex As Exception
                errCode = -5
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Only the standalone path owns Conn. After an open failure (-96) the reference is just
    ''' dropped instead of calling CloseDB. RS is released in both modes.
    ''' </summary>
    Public Sub Close()
        If Not invokeByZALTALIO Then
            If errCode <> -96 Then
                CloseDB(Conn)
                Conn = Nothing
            Else
                If Not IsDBNull(Conn) Then
                    Conn = Nothing
                End If
            End If
        End If
        RS = Nothing
    End Sub

    ''' <summary>
    ''' Main check. It validates the date, picks one contract row for customer, POS and date, then
    ''' runs local SQL checks when DLevel is 0, otherwise remote ESC checks chosen by Stopper. It
    ''' writes JSON to APIRetStr, the code to creditCheckErrCode, and returns the chosen credit
    ''' area, or "" when none.
    ''' </summary>
    Public Function mCreditCheck(ByRef APIRetStr As String, ByRef creditCheckErrCode As Integer, ByRef StatusMsg As String) As String
        Dim CreditArea As String
        Dim CreditAreaInput As String
        Dim iP, iMs As Integer
        Dim CreditAdd_I As String
        Dim CreditAdd_G As String
        Dim TRXD As String

        Dim sqltxt As String
        Dim ContractI As String
        Dim Cust2POS_I As String
        Dim Cust As String
        Dim CreditI As String
        Dim creditLim As Double
        Dim QtyLimit As Double
        Dim CPeriodGrace As Double
        Dim AR_ClearMode As String
        Dim Stopper As String
        Dim DLevel As String
        Dim CAcct As String
        Dim RCat As Integer

        Dim isError As Boolean
        Dim escErrCode As String
        Dim ErrMsg As String
        Dim Rslt As String


        Dim Cust2POS_Item_Ix As Integer
        Dim DL_CIx As Integer
        Dim DL_Grp() As String
        Dim DL_GrpN() As String
        Dim DL_Qty() As Double
        Dim CustLim2POS_P() As String
        Dim CustLim2POS_PC() As String
        Dim CustLim2POS_PQty() As Double
        Dim CustLim2POS_G() As String
        Dim CustLim2POS_GC() As String
        Dim CustLim2POS_GQty() As Double
        Dim CustLim2POS_Item_Cnt As Integer
        Dim CustLim2POS_G_Cnt As Integer
        Dim DueHD() As String
        Dim t_DueGrp() As String
        Dim Due As Double
        Dim DuePDiv() As String
        Dim isGrp As Boolean


        Dim sb_JSon As StringBuilder
        sb_JSon = New StringBuilder
        CreditArea = ""

        TRXD = getinputVar("TRXDate")
        ' TRXDate must be numeric because it is concatenated unquoted into the SQL date
        ' comparisons.
        If TRXD = "" OrElse Not IsNumeric(TRXD) Then errCode = -7

        CreditAreaInput = getinputVar("CreditArea")
        ' An empty CreditArea becomes "-1", which means no credit-area filter.
        If String.IsNullOrEmpty(CreditAreaInput) Then CreditAreaInput = "-1"
        ' Any earlier error, including constructor codes, produces a reply with only
        ' ResponseStatus.
        If errCode <> 0 Then
            sb_JSon.Append(bJSon2("ResponseStatus", errCode))
        Else
            sqltxt = "Select Cust2POS.I As Cust2POSI,CreditI,CLimit,CLimitGrace,QtyLimit,CPeriodGrace,Stopper,Cust2POS.Cust,AR_ClearMode,Role,DLevel,CreditArea.CAcct,RiskCategory"
            sqltxt = sqltxt & " From v_Cust2POS Cust2POS"
            sqltxt = sqltxt & " Inner Join v_Customer On Cust2POS.Cust=v_Customer.I"
            sqltxt = sqltxt & " Inner Join MD.CreditArea On Role=CreditArea.I"
            sqltxt = sqltxt & " Where DateFrom<=" & TRXD
            sqltxt = sqltxt & " And DateTo+86399>=" & TRXD
            ' iMs is 1 only when a specific credit area was requested. Val turns the input into a
            ' number for the Role filter.
            iMs = IIf(CreditAreaInput = "" OrElse CreditAreaInput = "-1", 0, 1)
            sqltxt = sqltxt & IIf(iMs <> 0, " And Cust2POS.Role=" & Val(CreditAreaInput), "")
            sqltxt = sqltxt & " And Cust2POS.POS='" & POSI & "'"
            sqltxt = sqltxt & " And v_Customer." & IIf(invokeByZALTALIO, "C", "PLXID") & "='" & SqlStr(CustomerID) & "'"
            ' DLevel 0 is sorted as 3, so DLevel 1, 2, 0 give keys 1, 2, 3 and that order. Within
            ' a level, higher RiskCategory comes first. Only the first row is used.
            sqltxt = sqltxt & " Order By (Case DLevel When 0 Then 3 Else DLevel End), RiskCategory DESC"

            RS.Open(QryCheckRW(sqltxt))
            Cust2POS_I = ""
            If Not RS.EOF Then
                CreditArea = RS.Fields("Role").Value
                Cust2POS_I = RS.Fields("Cust2POSI").Value
                CreditI = StrNull(RS.Fields("CreditI").Value)
                QtyLimit = CDblNull(RS.Fields("QtyLimit").Value)
                CPeriodGrace = CDblNull(RS.Fields("CPeriodGrace").Value)
                Stopper = StrNull(RS.Fields("Stopper").Value)
                Cust = RS.Fields("Cust").Value
                AR_ClearMode = StrNull(RS.Fields("AR_ClearMode").Value)
                DLevel = RS.Fields("DLevel").Value
                CAcct = StrNull(RS.Fields("CAcct").Value)
                RCat = RS.Fields("RiskCategory").Value
                ' A positive CLimitGrace replaces CLimit. With CLimitGrace 0 and CLimit 100, the
                ' limit is 100.
                creditLim = IIf(CDblNull(RS.Fields("CLimitGrace").Value) > 0, CDblNull(RS.Fields("CLimitGrace").Value), CDblNull(RS.Fields("CLimit").Value))
                RS.MoveNext()
                ' If the next row has the same RiskCategory, the match is ambiguous and the result
                ' is -12. Checking continues only while errCode is still 0.
                If (Not RS.EOF) AndAlso (CInt(RS.Fields("RiskCategory").Value) = RCat) Then
                    errCode = -12
                    StatusMsg = "Khách '" & CustomerID & "' có nhiều CreditArea/ hoặc nhiều hạn mức công nợ đang hiệu lực tại CHXD"
                End If
                RS.Close()

                ' Local checks. Stopper 1 checks the amount, 2 checks due dates, and 3 checks
                ' both.
                If DLevel = 0 Then
                    If errCode = 0 AndAlso (Stopper = "1" OrElse Stopper = "3") Then
                        ' Balance is the summed debit minus credit in this year's GL for the
                        ' customer's account at this POS. The check fails when limit - transaction
                        ' - balance < 0. For example, 1000 - 300 - 800 = -100 gives -21.
                        RS.Open(QryCheckRW("Select Sum(CnoDr-CnoCr) From " & Replace(TrTab, "T", "GL") & " GL Inner Join Customer Cust On Sub=Cust.I Where Acct='" & CAcct & "' And Cust." & IIf(invokeByZALTALIO, "C", "PLXID") & "='" & SqlStr(CustomerID) & "' And DstID=" & POSI & " And Fin=1 " & isEditSql))
                        If creditLim - TRXAmt - CDblNull(RS.Fields(0).Value) < 0 Then
                            errCode = -21
                            StatusMsg = "Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=" & FMN(creditLim, 0) & ", công nợ=" & FMNull(RS.Fields(0).Value, 0) & "/ giao dịch = " & FMN(TRXAmt, 0) & ")"
                        End If
                        RS.Close()
                    End If

                    ' The query finds open documents for this customer, POS, account and credit
                    ' area, dated no later than TRXD and past TRXD minus CPeriodGrace days. Their
                    ' amount must still exceed the summed CM1 child amounts.
                    If errCode = 0 AndAlso (Stopper = "2" OrElse Stopper = "3") Then
                        'due dates
                        'tranD + CPeriodGrace < TRXD <=> TRXD > tranD + CPeriodGrace <=> TranD < TRXD - CPeriodGrace = DUE
                        RS.Open(QryCheckRW("Select TR.D, TR.N From " & TrTab & " TR " &
                                "Inner Join Customer Cust On TR.srcID=Cust.I " &
                                "Left Join " &
                                "(Select RefI, Sum(DispAmt) As DispamtChild From " & TrTab & " Where T='CM1' And E=4 Group By RefI) ChildTR " &
                                "On TR.I=ChildTR.RefI " &
                                "Where (InvLevel In (3,5) Or T='Z002')" &
                                " And TR.SysS Is Null" &
                                " And TR.DstId=" & POSI &
                                " And Cust." & IIf(invokeByZALTALIO, "C", "PLXID") & "='" & SqlStr(CustomerID) & "'" &
                                " And TR.SrcClass='" & CAcct & "'" &
                                " And TR.D<=" & TRXD &
                                " And TR.i9=" & CreditArea &
                                " And TR.i10<" & DateParse(AyDate(DateAdd("d", -CPeriodGrace, ConvDate(DateStrVN(TRXD))))) &
                                " And TR.DispAmt-Coalesce(DispamtChild, 0)>0 " & isEditSql))

                        ' Any such row fails the check with -22. The message quotes the first
                        ' row's D and N.
                        If Not RS.EOF Then
                            errCode = -22
                            StatusMsg = "Khách vượt số ngày nợ (due-date + grace) tại cửa hàng (chứng từ vượt hạn mức ngày " & DateTimeStrVN(RS.Fields("D").Value) & ", số " & RS.Fields("N").Value & ")"
                        End If
                        RS.Close()
                    End If
                Else
                    ' ContractI is empty, so it adds nothing to the OPNAME values below.
                    escErrCode = "" : ErrMsg = "" : Rslt = "" : ContractI = ""
                    If errCode = 0 AndAlso (Stopper = "1" OrElse Stopper = "3") Then 'AR total
                        ' Remote total balance for the contract, with the timeout doubled. Rslt
                        ' must convert to a number. On isError the check is skipped here and
                        ' reported as -99 further down.
                        ESC_Func(RS, "OPNAME=ARTOTAL" & ContractI & "&Cust=" & Cust & "&CArea=" & CreditArea & "&ARClearMode=" & AR_ClearMode & "&TranD=" & TRXD, isError, escErrCode, ErrMsg, Rslt, 2)
                        If Not isError Then
                            If creditLim - TRXAmt - CDbl(Rslt) < 0 Then
                                errCode = -21
                                StatusMsg = "Khách vượt hạn mức công nợ theo hợp đồng (hạn mức tiền=" & FMN(creditLim, 0) & ", công nợ=" & FMN(Rslt, 0) & "/ giao dịch = " & FMN(TRXAmt, 0) & ")"
                            End If
                        End If
                    End If

                    ' Remote due-date check for Stopper 2, 3 or 30. An empty Rslt means nothing is
                    ' overdue.
                    If errCode = 0 AndAlso ((Stopper = "2" OrElse Stopper = "3") Or Stopper = "30") Then                                 'AR Due Dates
                        ESC_Func(RS, "OPNAME=ARDUEDATE" & ContractI & "&Cust=" & Cust & "&CArea=" & CreditArea & "&ARClearMode=" & AR_ClearMode & "&TranD=" & TRXD & "&CGraceperiod=" & CPeriodGrace, isError, escErrCode, ErrMsg, Rslt, 2)
                        If Not isError AndAlso Rslt <> "" Then
                            ' The fields are split on "||". The message reads 0 and 1 as dates, 2
                            ' as an amount and 3 as the document reference.
                            DueHD = Split(Rslt, "||")
                            errCode = -22
                            StatusMsg = "Khách vượt số ngày nợ (due-date + grace) theo hợp đồng (Ctừ " & DueHD(3) & " [" & DateTimeStrVN(DueHD(0)) & "] quá dudedate " & DateTimeStrVN(DueHD(1)) & ", số tiền: " & Math.Round(CDblNull(DueHD(2)), 0) & ")"
                        End If
                    End If

                    ' Quantity limits for Stopper 20 or 30. Per-product and per-group limits of
                    ' contract CreditI are loaded into arrays sized 50.
                    If errCode = 0 AndAlso ((Stopper = "20") OrElse (Stopper = "30")) Then
                        ReDim CustLim2POS_P(50), CustLim2POS_PC(50), CustLim2POS_PQty(50)

                        ReDim CustLim2POS_G(50), CustLim2POS_GC(50), CustLim2POS_GQty(50)

                        CreditAdd_I = ""

                        ReDim DL_Grp(50), DL_GrpN(50), DL_Qty(50)

                        RS.Open("Select ITE.P, v_Pa.C, QtyLimit From v_Cust2POS_Items ITE Inner Join v_Pa On ITE.P = v_Pa.I Where ITE.FK=" & CreditI)
                        CustLim2POS_Item_Cnt = 0
                        While Not RS.EOF
                            CustLim2POS_Item_Cnt = CustLim2POS_Item_Cnt + 1
                            CustLim2POS_P(CustLim2POS_Item_Cnt) = RS.Fields(0).Value
                            CustLim2POS_PC(CustLim2POS_Item_Cnt) = RS.Fields(1).Value
                            CustLim2POS_PQty(CustLim2POS_Item_Cnt) = CDblNull(RS.Fields(2).Value)

                            RS.MoveNext()
                        End While
                        RS.Close()

                        RS.Open("Select ITE.GRP, PGrp1.C, QtyLimit From v_Cust2POS_PGrps ITE Inner Join MD.PGrp1 On ITE.GRP=PGrp1.I Where ITE.FK=" & CreditI)
                        CustLim2POS_G_Cnt = 0
                        While Not RS.EOF
                            CustLim2POS_G_Cnt = CustLim2POS_G_Cnt + 1
                            CustLim2POS_G(CustLim2POS_G_Cnt) = RS.Fields(0).Value
                            CustLim2POS_GC(CustLim2POS_G_Cnt) = RS.Fields(1).Value
                            CustLim2POS_GQty(CustLim2POS_G_Cnt) = CDblNull(RS.Fields(2).Value)

                            RS.MoveNext()
                        End While
                        RS.Close()

                        ' With neither kind of limit configured, the whole transaction's quantity
                        ' is checked against QtyLimit. For example, 5000 - 1200 - 4000 = -200
                        ' gives -23.
                        If CustLim2POS_Item_Cnt = 0 AndAlso CustLim2POS_G_Cnt = 0 Then
                            'Check qty total
                            Due = 0
                            For iP = 1 To ProductCnt
                                Due = Due + Qtys(iP)
                            Next

                            ESC_Func(RS, "OPNAME=ARQTY" & ContractI & "&Cust=" & Cust & "&CArea=" & CreditArea & "&ARClearMode=" & AR_ClearMode & "&TranD=" & TRXD, isError, escErrCode, ErrMsg, Rslt, 2)
                            If Not isError Then
                                If QtyLimit - Due - CDbl(Rslt) < 0 Then
                                    errCode = -23
                                    StatusMsg = "Khách vượt hạn mức lượng tổng các mặt hàng theo hợp đồng (hạn mức lượng=" & FMN(QtyLimit, 0) & ", lượng due=" & FMN(Rslt, 0) & "/ giao dịch = " & FMN(Due, 0) & ")"
                                End If
                            End If
                        Else
                            ' For each product, an own limit found by product code triggers a
                            ' per-product remote quantity check (-24). When group limits exist,
                            ' the product's group also collects its transaction quantity in the
                            ' DL_ arrays.
                            For iP = 1 To ProductCnt
                                If Products(iP) <> "" Then
                                    isGrp = False
                                    For Cust2POS_Item_Ix = 1 To CustLim2POS_Item_Cnt
                                        If Products(iP) = CustLim2POS_PC(Cust2POS_Item_Ix) Then
                                            isGrp = True
                                            ESC_Func(RS, "OPNAME=ARQTY" & ContractI & "&Cust=" & Cust & "&CArea=" & CreditArea & "&ARClearMode=" & AR_ClearMode & "&TranD=" & TRXD & "&P=" & CustLim2POS_P(Cust2POS_Item_Ix), isError, escErrCode, ErrMsg, Rslt, 2)
                                            If Not isError Then
                                                If CustLim2POS_PQty(Cust2POS_Item_Ix) - Qtys(iP) - CDbl(Rslt) < 0 Then
                                                    errCode = -24
                                                    StatusMsg = "Khách vượt hạn mức lượng mã hhóa " & Products(iP) & " theo hợp đồng (hạn mức lượng=" & FMN(CustLim2POS_PQty(Cust2POS_Item_Ix), 0) & ", lượng due=" & FMN(Rslt, 0) & "/ giao dịch = " & FMN(Qtys(iP), 0) & ")"
                                                End If
                                            End If
                                            Exit For
                                        End If
                                    Next

                                    ' CreditAdd_I is read below to match the product's group.
                                    ' Without group limits it stays "" from its reset, so a
                                    ' product with no own limit gets -25.
                                    If CustLim2POS_G_Cnt > 0 Then
                                        RS.Open("Select v_Pa.Grp1, PGrp1.N From v_Pa Inner Join MD.PGrp1 On v_Pa.Grp1=PGrp1.I Where v_Pa.C='" & SqlStr(Products(iP)) & "'")
                                        If Not RS.EOF Then
                                            CreditAdd_I = RS.Fields(0).Value
                                            CreditAdd_G = RS.Fields(1).Value
                                        Else
                                            CreditAdd_I = ""
                                            CreditAdd_G = ""
                                        End If
                                        RS.Close()
                                        If CreditAdd_I <> "" Then GrpData_GrpAdd(DL_CIx, DL_Grp, DL_GrpN, DL_Qty, CreditAdd_I, CreditAdd_G, Qtys(iP))
                                    End If

                                    If Not isGrp Then
                                        If CustLim2POS_G_Cnt > 0 Then
                                            For Cust2POS_Item_Ix = 1 To CustLim2POS_G_Cnt
                                                If CreditAdd_I = CustLim2POS_G(Cust2POS_Item_Ix) Then
                                                    isGrp = True
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If Not isGrp Then
                                            errCode = -25
                                            StatusMsg = "Khách chưa có cấu hình hạn mức lượng mã hoặc nhóm hhóa " & Products(iP)
                                            Exit For
                                        End If
                                    End If

                                    ' A nonzero errCode counts as True and stops the product loop
                                    ' at the first failure.
                                    If errCode Then Exit For
                                End If
                            Next

                            ' Group check. ARQTYGRP returns "product:qty" pairs joined by ";".
                            ' Each due quantity is added to its group total, and each total is
                            ' compared with that group's limit.
                            If errCode = 0 AndAlso CustLim2POS_G_Cnt > 0 Then
                                'Check qty group
                                ESC_Func(RS, "OPNAME=ARQTYGRP" & ContractI & "&Cust=" & Cust & "&CArea=" & CreditArea & "&ARClearMode=" & AR_ClearMode & "&TranD=" & TRXD, isError, escErrCode, ErrMsg, Rslt, 2)
                                If Not isError AndAlso Rslt <> "" Then
                                    t_DueGrp = Split(Rslt, ";")
                                    For iP = 0 To UBound(t_DueGrp)
                                        DuePDiv = Split(t_DueGrp(iP), ":")
                                        GrpData_ProdAdd(DL_CIx, DL_Grp, DL_GrpN, DL_Qty, DuePDiv(0), DuePDiv(1))
                                    Next
                                End If

                                ' A group fails only when its total is strictly above its limit.
                                ' For example, transaction 300 plus due 800 is 1100, which is
                                ' above 1000 and gives -24.
                                For iP = 1 To DL_CIx
                                    For Cust2POS_Item_Ix = 1 To CustLim2POS_G_Cnt
                                        If DL_Grp(iP) = CustLim2POS_G(Cust2POS_Item_Ix) Then
                                            If Not (DL_Qty(iP) > CustLim2POS_GQty(Cust2POS_Item_Ix)) Then
                                                Exit For
                                            Else
                                                errCode = -24
                                                StatusMsg = "Khách vượt hạn mức lượng nhóm hhóa " & CustLim2POS_GC(Cust2POS_Item_Ix) & " (hạn mức lượng=" & FMN(CustLim2POS_GQty(Cust2POS_Item_Ix), 0) & ", lượng due + giao dịch = " & FMN(DL_Qty(iP), 0) & ")"
                                                Exit For
                                            End If
                                        End If
                                    Next

                                    If errCode Then Exit For
                                Next

                            End If
                        End If
                    End If

                    ' isError reflects only the last ESC call made. It replaces any earlier code
                    ' with -99.
                    If isError Then
                        errCode = -99
                        StatusMsg = "Không kết nối được với trung tâm dữ liệu! /Error = " & escErrCode & " /" & ErrMsg
                    End If
                End If

            Else
                ' No contract row gives -13 when a specific credit area was requested, and -11
                ' otherwise.
                RS.Close()

                If CreditAreaInput <> "" AndAlso CreditAreaInput <> "-1" Then
                    errCode = -13
                    StatusMsg = "Khách '" & CustomerID & "' không có hạn mức công nợ đối với input CreditArea '" & CreditAreaInput & "'"
                Else
                    errCode = -11
                    StatusMsg = "Khách '" & CustomerID & "' không có hạn mức công nợ"
                End If
            End If

            ' StatusMsg is inserted unescaped. ContractI carries the chosen Cust2POS row id.
            sb_JSon.Append("""ResponseStatus"":""" & errCode & """" & "," &
                           """StatusDescription"":""" & StatusMsg & """" & "," &
                           """ContractI"":""" & Cust2POS_I & """" & "," &
                           """CreditArea"":""" & CreditArea & """")
        End If

        APIRetStr = "{" & sb_JSon.ToString() & "}"
        sb_JSon = Nothing

        creditCheckErrCode = errCode
        Return CreditArea
    End Function

    ''' <summary>
    ''' Finds the group of product P, matched by id rather than code, and adds Qty only to a group
    ''' already collected from the transaction. Groups not bought in this transaction are ignored,
    ''' and GrpDataCnt and Grp1Ns are left unchanged.
    ''' </summary>
    Private Sub GrpData_ProdAdd(ByRef GrpDataCnt As Integer, ByRef Grp1s() As String, ByRef Grp1Ns() As String, ByRef Grp1Qtys() As Double, ByRef P As String, ByVal Qty As Double)
        Dim t_CreditAdd_I As String
        Dim t_CreditAdd_G As String
        Dim iP_DLCIx As Integer

        RS.Open("Select v_Pa.Grp1, PGrp1.N From v_Pa Inner Join MD.PGrp1 On v_Pa.Grp1=PGrp1.I Where v_Pa.I='" & SqlStr(P) & "'")
        t_CreditAdd_I = RS.Fields(0).Value
        t_CreditAdd_G = RS.Fields(1).Value
        RS.Close()

        For iP_DLCIx = 1 To GrpDataCnt
            If t_CreditAdd_I = Grp1s(iP_DLCIx) Then
                Grp1Qtys(iP_DLCIx) = Grp1Qtys(iP_DLCIx) + Qty
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Find-or-append. With groups [G1], adding G2 with quantity 10 makes the count 2 and G2's
    ''' total 10. Adding G1 with quantity 5 then raises G1's total by 5.
    ''' </summary>
    Private Sub GrpData_GrpAdd(ByRef GrpDataCnt As Integer, ByRef Grp1s() As String, ByRef Grp1Ns() As String, ByRef Grp1Qtys() As Double, ByRef Grp1 As String, ByRef Grp1N As String, ByVal Qty As Double)
        Dim iP_DLCIx, iCIx As Integer

        iCIx = 0
        For iP_DLCIx = 1 To GrpDataCnt
            If Grp1 = Grp1s(iP_DLCIx) Then
                iCIx = iP_DLCIx
                Exit For
            End If
        Next

        If iCIx = 0 Then
            GrpDataCnt = GrpDataCnt + 1
            iCIx = GrpDataCnt

            Grp1s(iCIx) = Grp1
            Grp1Ns(iCIx) = Grp1N
        End If

        Grp1Qtys(iCIx) = Grp1Qtys(iCIx) + Qty
    End Sub

End Class

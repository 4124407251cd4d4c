Imports System.Web
Imports JALBEZA
Imports JALBEZA.localsetting
Imports BOSG.mdef
Imports ADODB
Imports Newtonsoft.Json

Partial Public Module EvalTR
    ''' <summary>
    ''' Runs a chain of checks on one line (lineNumber) of element elm and returns "" when the line
    ''' passes, or a "code^text;" message when it fails. Most checks assign the result, so a later
    ''' failing check replaces an earlier message; only the 401 checks append with &amp;=. Several
    ''' branches leave early with Exit Function and skip the checks after them. RS is opened and
    ''' closed inside each check, so it must be closed when passed in. InventoryCheck, TrDir and
    ''' TrDate are only read here.
    ''' </summary>
    Public Function WaterEval(ByRef RS As Recordset, ByVal elmsrc As Long, ByVal dstID As Long, ByVal trtab As String, ByVal trTypeCode As String, ByVal elm As String, ByVal elmName As String, ByVal ET As Integer, ByVal waterID As String, ByRef InventoryCheck As Boolean, ByRef TrDir As Integer, ByRef TrDate As Long, ByVal WShift As String, ByVal batch As String, ByVal lineNumber As Integer, ByVal CalledBy As Short, ByVal CArea As Integer) As String
        ' The empty string is the success value. Every later check tests or overwrites this same
        ' return variable.
        WaterEval = ""
        Dim qryStr, sql, accElm, accWater, accQtyParent, accInv As String
        Dim colIdx, ent As Integer
        Dim WaterItems As String = ""
        Dim WaterItemsKM As String = ""
        Dim ChangeAble, TakeAble, InventoryTest, IsWS5, WS1CanCtrl As Boolean
        Dim SE5Itm, WS5Itm, KMItms As String
        Dim accElms(), StrQtyParent(), accQtyParent1() As String
        Dim acc, accQty, Qty As Double
        Dim accE As Boolean
        Dim accFrom, accTo, accI5 As Long
        Dim NetTk_CaseSE2_SE3, Tk_CaseSE2_SE3 As String

        ' Check trùng bill
        If batch <> "" And waterID <> "" Then
            ' For ORD, the second table is "T" followed by the session's DBYEAR value; other codes
            ' join trtab to itself. A row is found when some row's RefI points at a row of this
            ' batch whose WaterID matches, or whose T is not WS3.
            If UCase(trTypeCode) = "ORD" Then
                RS.Open(QryCheckRW("Select T1.I From " & trtab & " T1 Inner Join T" & HttpContext.Current.Session("DBYEAR") & " T2 On T1.I=T2.RefI Where T1.B=" & batch & " And (T1.WaterID=" & waterID & " Or T1.T<>'WS3')"))
            Else
                RS.Open(QryCheckRW("Select T1.I From " & trtab & " T1 Inner Join " & trtab & " T2 On T1.I=T2.RefI Where T1.B=" & batch & " And (T1.WaterID=" & waterID & " Or T1.T<>'WS3')"))
            End If
            If Not RS.EOF Then
                WaterEval = "605^" & elmName & " (line number : " & lineNumber & ");"
            End If
            RS.Close()
            ' CONT runs the query but discards its outcome, so a CONT line never stops at this
            ' point.
            If UCase(trTypeCode) = "CONT" Then
                WaterEval = ""
            End If
            ' Exits only when the check above left a message; a passing line goes on to the later
            ' checks.
            If WaterEval <> "" Then Exit Function
        End If

        If elm = "211" And CalledBy = 1 Then ' kiểm tra hóa đơn theo số bill
            accInv = frmcell(elm, 14, 1)
        End If

        ' Kiểm tra vật phẩm trùng
        If ET = 3 And CalledBy = 1 Then
            ' For ET=3 the invoice number comes from column c_MaxTR_i of this line and must pass
            ' isAyInteger before any query runs.
            accInv = frmcell(elm, c_MaxTR_i, lineNumber)
            If Not isAyInteger(accInv) Then
                WaterEval = "INV_NOT_NUMBER^Số hóa đơn không hợp lệ;"
                Exit Function
            Else
                ' The uniqueness query runs only when TrDir is 1. It matches i11 without regard to
                ' case, with single quotes doubled, so "ab'c" becomes 'AB''C'. i12 is cast to
                ' BIGINT text and compared with CLng(accInv), so an entry of "007" matches a
                ' stored 7. The B<> filter leaves out rows of the batch being saved.
                If TrDir = 1 Then
                    qryStr = "Select I From " & trtab & " Where ET=3 " &
                                                      "And Upper(i11)='" & Replace(UCase(frmcell(elm, 11, lineNumber)), "'", "''") & "' " &
                                                     "And CAST(i12 AS " & databasesys.SQLDataType("BIGINT") & ")='" & CLng(accInv) & "'" &
                                                     IIf(batch = "", "", " And B<>" & batch)
                    RS.Open(QryCheckRW(qryStr))
                    If Not RS.EOF Then
                        RS.Close()
                        WaterEval = "INV_OCCUPIED^;"
                        Exit Function
                    Else
                        RS.Close()
                    End If
                End If
            End If
        End If


        ' Check TPL
        If WShift <> "" Then
            ' When WShift is set and ET is 3, the function returns at the Exit Function below
            ' whatever the outcome, so none of the later checks run. A non-numeric invoice skips
            ' the query and returns "".
            If ET = 3 Then
                If IsNumeric(frmcell(elm, c_MaxTR_i, lineNumber)) Then
                    ' accInv is a String, so the CLng result is stored back as text; "007" is
                    ' stored as "7".
                    accInv = CLng(frmcell(elm, c_MaxTR_i, lineNumber))
                    ' The invoice must lie inside the i2..i3 range of a WS1, E=10031 row of the
                    ' same shift whose InvMaster.C matches column 11. Example: a row with i2=100
                    ' and i3=199 accepts 150 and rejects 200 with INV_NOT_FOUND.
                    qryStr = "Select TR.I From " & trtab & " TR " &
                             "Inner Join InvMaster On waterID=InvMaster.I " &
                             "Where T='WS1' And E=10031 And WShift=" & WShift & " " &
                             "And Upper(InvMaster.C)='" & Replace(UCase(frmcell(elm, 11, lineNumber)), "'", "''") & "' " &
                             "And i2<=" & accInv & " And i3>=" & accInv
                    RS.Open(QryCheckRW(qryStr))
                    If RS.EOF Then
                        WaterEval = "INV_NOT_FOUND^;"
                    End If
                    RS.Close()
                End If
                Exit Function
            ElseIf ET <> 1 Then
                If Not SetORIndex(UCase(trTypeCode), "WS1", "WS3") >= 0 Then
                    WaterEval = ""
                    Exit Function
                End If
            End If

            Select Case UCase(trTypeCode)
                Case "WS1" ' TP_PL check xuat hang vs truc nao, xuat dung tk nhe
                    ' Any other ET=1 WS1 row of the same shift and water ID outside this batch
                    ' produces 601.
                    sql = "Select I From " & trtab &
                         " Where T='" & trTypeCode & "' And ET=1 And WShift=" & WShift &
                         " And WaterID=" & waterID &
                         IIf(batch = "", "", " And B<>" & batch)
                    RS.Open(QryCheckRW(sql))
                    If Not RS.EOF Then
                        WaterEval = "601^" & elmName & " (line number: " & lineNumber & ");"
                    End If
                    RS.Close()
                    ' When frmitem reports "-1" for src plus elm and the user lacks role "101",
                    ' the 101 message replaces any 601 message set just above.
                    If frmitem("src" & elm) = "-1" Then ' Empty if any
                        If Not isUserRole("101") Then ' Only manager
                            WaterEval = "101^" & elmName & ";" 'ko co quyen mo SCAN hang hoa
                        End If
                    End If

                Case "WS3" ' Không cần kiểm tra theo: phiếu điều chỉnh tồn kho đầu, phiếu doanh số

                Case "491", "IV1", "IV3", "IV4", "GA3", "WS0", "D1", "D10", "D2", "D3", "D4", "B5", "B15", "WS5", "GL4", "INVC", "TT3", "IV7"
                    ' Do nothing

                Case Else
                    ' For codes other than KM01 and KM02, when CalledBy is 1, the shift must hold
                    ' either an ET=1 WS1 row whose pump's tank has P equal to waterID, or an ET=2
                    ' WS1 row with this waterID itself. If neither union branch returns a row, the
                    ' result is 6021.
                    If UCase(trTypeCode) <> "KM01" And UCase(trTypeCode) <> "KM02" Then
                        If CalledBy = 1 Then
                            sql = "Select TPL.waterID From " & trtab & " TPL " &
                                           "Inner Join Pump On TPL.WaterID=Pump.I " &
                                           "Inner Join Tank On Pump.Tank=Tank.I " &
                                           "Where T='WS1' And Wshift=" & WShift & " " &
                                           "And Tank.P=" & waterID & " And ET=1 " &
                                           "UNION Select TPL.waterID From " & trtab & " TPL " &
                                           "Where T='WS1' And Wshift=" & WShift & " " &
                                           "And TPL.waterID=" & waterID & " And ET=2"
                            RS.Open(QryCheckRW(sql))
                            If RS.EOF Then
                                WaterEval = "6021^" & elmName & " (line number: " & lineNumber & ");"
                            End If
                            RS.Close()
                        End If
                    End If
            End Select
        End If

        Select Case UCase(trTypeCode)
            Case "401", "406", "411" ' Hang khuyen mai 
                ' Collects the codes from column 0 of each non-blank line of elm into a list where
                ' each code ends with a comma. The first exception ends the scan, so later lines
                ' are not read.
                For colIdx = 1 To frmitem("waterMaxLines" & elm)
                    Try
                        If frmcell(elm, 0, colIdx).Trim <> "" Then
                            WaterItems = WaterItems & ExtractCodePart(frmcell(elm, 0, colIdx).Trim) & ","
                        End If
                    Catch ex As Exception
                        Exit For
                    End Try
                Next

                ' From element 611, only lines whose column 2 code is "110" are added, and again
                ' the first exception stops the scan.
                For colIdx = 1 To frmitem("waterMaxLines611")
                    Try
                        If frmcell("611", 0, colIdx).Trim <> "" Then
                            If ExtractCodePart(frmcell("611", 2, colIdx).Trim) = "110" Then
                                WaterItemsKM = WaterItemsKM & ExtractCodePart(frmcell("611", 0, colIdx).Trim) & ","
                            End If
                        End If
                    Catch ex As Exception
                        Exit For
                    End Try

                Next
                ' Each code from 611 must also appear among this element's codes. The check is
                ' skipped when either list is empty.
                If WaterItems <> "" Then
                    If WaterItemsKM <> "" Then
                        StrQtyParent = Split(WaterItemsKM, ",")
                        For colIdx = 0 To StrQtyParent.Length - 1
                            ' Wrapping both sides in commas makes the match whole-token: ",B2," is
                            ' found in ",A1,B2," but ",B," is not. The first missing code sets the
                            ' error and ends the loop.
                            If StrQtyParent(colIdx) <> "" And InStr("," & WaterItems, "," & StrQtyParent(colIdx) & ",") <= 0 Then
                                WaterEval = "Error^Hàng hóa KM không có trong hàng hóa xuất tương ứng;"
                                Exit For
                            End If
                        Next
                    End If
                End If

            Case "IV1", "IV2", "IV3", "IV4", "IV5", "IV7", "IVX"  ' phiếu nhập kho: 1-Double entries
                ' This check runs only for element "4".
                If elm = "4" Then
                    KMItms = ""
                    WS5Itm = ""
                    For colIdx = 1 To frmitem("waterMaxLines" & elm)
                        Try
                            ' Both lists grow under the same non-blank test, so entry n of KMItms
                            ' (the column 0 code) and entry n of WS5Itm (taken from column 6) come
                            ' from the same line. The empty Catch silently skips a line that
                            ' raises.
                            If frmcell(elm, 0, colIdx).Trim <> "" Then
                                KMItms = KMItms & ExtractCodePart(frmcell(elm, 0, colIdx).Trim) & ","
                            End If
                            If frmcell(elm, 0, colIdx).Trim <> "" Then
                                WS5Itm = WS5Itm & ExtractCodePart(frmcell(elm, 6, colIdx).Trim) & ","
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                    accQtyParent = ""
                    If KMItms <> "" Then
                        StrQtyParent = Split(KMItms, ",")
                        accQtyParent1 = Split(WS5Itm, ",")
                        ' Builds accWater as the distinct codes in order of first appearance.
                        ' Example: KMItms "A,B,A," splits to A, B, A and an empty entry, which
                        ' gives accWater "A,B".
                        accWater = StrQtyParent(0)
                        If StrQtyParent.Length > 1 Then
                            For colIdx = 1 To StrQtyParent.Length - 1
                                If StrQtyParent(colIdx) <> "" And InStr("," & accWater & ",", "," & StrQtyParent(colIdx) & ",") < 1 Then
                                    accWater = accWater & "," & StrQtyParent(colIdx)
                                End If
                            Next
                        End If
                        If accWater <> "" Then
                            accElms = Split(accWater, ",")
                            For colIdx = 0 To accElms.Length - 1
                                acc = 0.0
                                ' Adds up the column 6 amounts of every line carrying this code,
                                ' after removing spaces. An amount that CDbl cannot parse adds
                                ' nothing. Example: two A lines of 0.005 and 0.004 total 0.009,
                                ' which is below 0.01 and fails.
                                For ent = 0 To StrQtyParent.Length - 1
                                    If accElms(colIdx) = StrQtyParent(ent) Then
                                        accQtyParent = accElms(colIdx)
                                        Try
                                            acc = acc + CDbl(Replace(accQtyParent1(ent), " ", ""))
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Next
                                If acc < 0.01 Then
                                    WaterEval = "Error^Hàng hóa " & accElms(colIdx) & " có tổng lượng < 0.01 lít;"
                                    Exit For
                                End If
                            Next
                        Else
                            ' This branch is reached when the first extracted code is empty
                            ' although KMItms is not.
                            WaterEval = "Error^Chưa có hàng hóa, kiểm tra lại1;"
                        End If
                    Else
                        WaterEval = "Error^Chưa có hàng hóa, kiểm tra lại;"
                    End If
                End If
        End Select

        Select Case UCase(trTypeCode)
            Case "IV1", "IV2", "E421", "E422", c_TCode_E423, "IV7" ' phiếu nhập kho: 1-Double entries
                ' Runs only for ET=1 lines when CalledBy is 1.
                If ET = 1 And CalledBy = 1 Then
                    ' Column 6 may exceed column 9 by at most 0.001. With column 9 at 10, a value
                    ' of 10.0005 passes and 10.002 fails with 603.
                    If CDbl(frmcellNum(elm, 6, lineNumber)) - 0.001 > CDbl(frmcellNum(elm, 9, lineNumber)) Then
                        WaterEval = "603^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(frmcell(elm, 9, lineNumber), 2) & ");"
                    End If
                    ' Except for IV2, when elmsrc is 0 or more, the row named by frmitem("RefI" &
                    ' elm & "__" & lineNumber) must carry SrcID equal to elmsrc. A 603.2 message
                    ' replaces a 603 message set just above.
                    If UCase(trTypeCode) <> "IV2" Then
                        If elmsrc >= 0 Then
                            With RS
                                qryStr = "Select SrcID From " & trtab & " Where I=" & CLng(frmitem("RefI" & elm & "__" & lineNumber)) & " And SrcID=" & elmsrc
                                .Open(QryCheckRW(qryStr))
                                If RS.EOF Then
                                    WaterEval = "603.2^" & elmName & ";"
                                End If
                                .Close()
                            End With
                        End If
                    End If
                End If


            Case "PC1", "PC3", "PC8", "PC81", "PC9" ' phiếu giấy tiền : 1-Double entries
                ' A blank column 10 skips the date check.
                If frmcell(elm, 10, lineNumber) = "" Then Exit Select

                ' TrDate must be strictly earlier than the parsed column 10 date; an equal value
                ' fails.
                If TrDate >= DateTimeParse(frmcell(elm, 10, lineNumber)) Then
                    WaterEval = "DATE_TIME^(Ngày hiệu lực phải nhỏ hơn ngày hết hạn);"
                End If

            Case "D2" ' doanh số công nợ
                If batch = "" Then Exit Select
                With RS
                    ' Counts CM1 rows whose REFI points at a row of this batch and whose i11 is
                    ' among this batch's N values. Any such row returns 605 at once and skips the
                    ' stock checks below. Without a batch the check does not run.
                    .Open(QryCheckRW("Select Count(I) From " & trtab & " T1 " & _
                        "Where T='CM1' and REFI In (Select I From " & trtab & " T2 Where B=" & batch & ") and i11 in " & "(Select N From " & trtab & " T3 where B=" & batch & ")"))
                    If CDblNull(.Fields(0).Value) > 0 Then
                        WaterEval = "605^" & elmName & " (line number: " & lineNumber & ");"
                    End If
                    .Close()
                    If WaterEval <> "" Then Exit Function
                End With
            Case "BK10" ' bảng kê thuế: 1-Double entries
                Try
                    ' For element 601, column 11 or the Remarks value must be non-blank. The Try
                    ' swallows any error raised while reading them and leaves the result
                    ' unchanged.
                    If elm = "601" And frmcell(elm, 11, lineNumber).Trim = "" And frmitem("Remarks" & elm).Trim = "" Then
                        WaterEval = "DIENGIAI_REQUIED^" & elmName & " (line number: " & lineNumber & " ""Ghi chú/Diễn giải"" không được để trống!);"
                    End If
                Catch ex As Exception

                End Try

            Case "CBK", "BK3", "BK4", "BK5", "BK9" ' thanh toán chi phí

                If elmsrc >= 0 Then
                    With RS
                        ' DateTo+86399 moves the end of the period forward by one second short of
                        ' 24 hours, so when DateTo is D, any TrDate up to D+86399 passes.
                        qryStr = "Select I From PPERIOD Where I=" & elmsrc & " And DateFrom<=" & TrDate & " And DateTo+86399 >=" & TrDate
                        .Open(QryCheckRW(qryStr))
                        If RS.EOF Then
                            WaterEval = "DATEFROM_DATETO^(Ngày chứng từ phải trong khoảng thời gian kỳ thanh toán);"
                        End If
                        .Close()
                    End With
                End If

                ' For BK3 and BK9, the element named by frmitem("elmCode1") must have at least one
                ' line with a non-empty column 0.
                If UCase(trTypeCode) = "BK3" Or UCase(trTypeCode) = "BK9" Then
                    accElm = frmitem("elmCode1")
                    accE = False
                    For colIdx = 1 To frmitem("waterMaxLines" & accElm)
                        If frmcell(accElm, 0, colIdx) <> "" Then
                            accE = True
                            Exit For
                        End If
                    Next

                    If accE = False Then
                        WaterEval = "601_NULL^Cần nhập phần kê chi phí!;"
                    End If
                End If

                Try
                    If UCase(trTypeCode) = "BK3" Or UCase(trTypeCode) = "BK5" Or UCase(trTypeCode) = "BK9" Then
                        If elm = "601" And frmcell(elm, 11, lineNumber).Trim = "" And frmitem("Remarks" & elm).Trim = "" Then
                            WaterEval = "DIENGIAI_REQUIED^" & elmName & " (line number: " & lineNumber & " ""Ghi chú/Diễn giải"" không được để trống!);"
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' Applies the same 0.001 tolerance between columns 6 and 9 as the stock-entry
                ' codes above, for CBK only.
                If UCase(trTypeCode) = "CBK" And ET = 1 And CalledBy = 1 Then ' Kiểm tra giảm kê chi phí
                    If CDbl(frmcellNum(elm, 6, lineNumber)) - 0.001 > CDbl(frmcellNum(elm, 9, lineNumber)) Then
                        WaterEval = "603^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(frmcellNum(elm, 9, lineNumber), 2) & ");"
                    End If
                End If

                ' The two duplicate-invoice queries below run only for ET=3 lines when CalledBy is
                ' 1.
                If ET <> 3 Then Exit Select
                If CalledBy <> 1 Then Exit Select

                ' Looks for a row with the same i11, i12 and i14 (compared without regard to
                ' case), the same WaterID from column 0, the same type code and the same SRCID,
                ' outside this batch. CLng raises if column 0 is not numeric.
                sql = "Select i12 From " & trtab & " Where ET=3 " & _
                "And Upper(i11)='" & Replace(UCase(frmcell(elm, 11, lineNumber)), "'", "''") & "' " & _
                "And WaterID=" & CLng(frmcell(elm, 0, lineNumber)) & " " & _
                "And Upper(i12)='" & Replace(UCase(frmcell(elm, c_MaxTR_i, lineNumber)), "'", "''") & "' " & _
                "And Upper(i14)='" & Replace(UCase(frmcell(elm, 14, lineNumber)), "'", "''") & "' " &
                    "And Upper(T)='" & UCase(trTypeCode) & "' " & _
                        "And SRCID=" & elmsrc & " " & _
                                    IIf(batch = "", "", " And B<>" & batch)
                RS.Open(QryCheckRW(sql))
                If Not RS.EOF Then
                    WaterEval = "INV_OCCUPIED^Trùng số hóa đơn cùng kỳ thanh toán: " & elmName & "(" & RS.Fields(0).Value & ");"
                End If
                RS.Close()

                ' The second query searches all five payment codes under a different SRCID and
                ' does not filter on WaterID. When both queries find rows, this message replaces
                ' the first.
                sql = "Select i12 From " & trtab & " Where ET=3 " & _
                "And Upper(i11)='" & Replace(UCase(frmcell(elm, 11, lineNumber)), "'", "''") & "' " & _
                "And Upper(i12)='" & Replace(UCase(frmcell(elm, c_MaxTR_i, lineNumber)), "'", "''") & "' " & _
                "And Upper(i14)='" & Replace(UCase(frmcell(elm, 14, lineNumber)), "'", "''") & "' " & _
                    "And Upper(T) In ('CBK','BK3','BK4','BK5','BK9') " & _
                        "And SRCID<>" & elmsrc & " " & _
                                    IIf(batch = "", "", " And B<>" & batch)
                RS.Open(QryCheckRW(sql))
                If Not RS.EOF Then
                    WaterEval = "INV_OTCUPIED^Trùng số hóa đơn khác kỳ thanh toán: " & elmName & "(" & RS.Fields(0).Value & ");"
                End If
                RS.Close()


            Case "CM1" ' Chi phi mua hang: 1-Double entries
                ' ET=1 compares column 6 with column 9, and ET=2 compares column 14 with column 9.
                ' Other ET values are not checked.
                If ET = 1 Then
                    If CDbl(frmcellNum(elm, 6, lineNumber)) - 0.001 > CDbl(frmcellNum(elm, 9, lineNumber)) Then
                        WaterEval = "603^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(frmcell(elm, 9, lineNumber), 2) & ");"
                    End If
                ElseIf ET = 2 Then
                    If CDbl(frmcellNum(elm, 14, lineNumber)) - 0.001 > CDbl(frmcellNum(elm, 9, lineNumber)) Then
                        WaterEval = "603.3^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(frmcell(elm, 9, lineNumber), 2) & ");"
                    End If
                End If


            Case "B15", "B20"
                If ET = 1 Then
                    ' The compared column is paramCnt minus 2, so a paramCnt of 12 compares column
                    ' 10 with column 9. Both values pass through RemNumSepr first.
                    If (CDbl(RemNumSepr(frmcell(elm, CInt(frmitem("paramCnt" & elm)) - 2, lineNumber))) - 0.001 > CDbl(RemNumSepr(frmcell(elm, 9, lineNumber)))) Then
                        WaterEval = "603.5^" & elmName & " (line number: " & lineNumber & ", Amt parent=" & FMN(frmcell(elm, 9, lineNumber), 2) & ");"
                    End If
                End If
            Case "WS5"
                ' For element 1004, the range from columns 2 and 3 must lie inside the i2..i3
                ' range of one WS1, E=10031 row with the same water and shift. The inner join also
                ' requires a matching POS row. Example: a row with 100-199 accepts 120-150 and
                ' rejects 180-220.
                If CalledBy = 1 Then
                    If elm = "1004" Then
                        accElm = "1004"
                        accFrom = frmcellNum(elm, 2, lineNumber)
                        accTo = frmcellNum(elm, 3, lineNumber)
                        With RS
                            .Open(QryCheckRW("Select i2, i3 From " & trtab & " Inner Join POS On DstID=POS.I " &
                                         "Where (T='WS1' And E=10031) And WaterID=" & waterID & " And Wshift=" & WShift & " And i2<=" & accFrom & " And i3>=" & accTo))
                            If .EOF Then
                                WaterEval = "INV_WS5_R^" & elmName & " (line number: " & lineNumber & ");"
                            End If
                            .Close()
                        End With
                    End If
                End If
            Case "411", "412"
                If CalledBy = 1 Then
                    accElm = frmitem("elmCode1")
                    ' When CArea is 2 and the POS row for dstID has a Mar with any PC8 price, the
                    ' price check is skipped. Otherwise the price row comes from column 8 of the
                    ' elmCode1 element.
                    If CArea = 2 Then
                        RS.Open(QryCheckRW("Select Distinct POS.Mar from POS Inner join TPrice On POS.Mar = TPrice.DstID Where TPrice.T='PC8' And POS.I='" & dstID & "'"))
                        If Not RS.EOF Then
                            RS.Close()
                        Else
                            RS.Close()
                            ' The minimum is i8 and the maximum is i9, each falling back to i7
                            ' when null. With i7=100, i8 null and i9=120, the range is 100 to 120,
                            ' so 90 gives SALE_PRICE_MIN and 130 gives SALE_PRICE_MAX.
                            RS.Open(QryCheckRW("Select Coalesce(i8,i7),coalesce(i9,i7), WaterID From TPRICE Where I='" & CLng(frmcell(accElm, 8, lineNumber)) & "'"))
                            acc = frmcellNum(accElm, 7, lineNumber)
                            If Not RS.EOF Then
                                If acc < RS.Fields(0).Value Then
                                    WaterEval = "SALE_PRICE_MIN^at line number: " & lineNumber & ". " & acc & "<" & FMN(RS.Fields(0).Value, 2) & ");"
                                ElseIf acc > RS.Fields(1).Value Then
                                    WaterEval = "SALE_PRICE_MAX^at line number: " & lineNumber & ". " & acc & ">" & FMN(RS.Fields(1).Value, 2) & ");"
                                End If
                                ' A price row for a different water ID appends 401, so this
                                ' message can follow a price message.
                                If waterID <> RS.Fields(2).Value Then
                                    WaterEval &= "401^at line number: " & lineNumber & ");"
                                End If
                            Else
                                WaterEval = "SALE_PRICE_NA^at line number: " & lineNumber & ".;"
                            End If
                            RS.Close()
                        End If
                    End If
                End If

            Case "490", "491"
                ' Only water IDs whose GRP1 group has PARENT=11 are checked. The query runs even
                ' when CalledBy is not 1, but the error is raised only when it is 1.
                Qty = frmcellNum(elm, 6, lineNumber)
                With RS
                    .Open(QryCheckRW("Select v_Pa.C from v_Pa Inner Join v_Pgrp On v_Pa.GRP1=v_Pgrp.I where v_Pa.I=" & waterID & " and v_Pgrp.PARENT=11"))
                    If Not RS.EOF Then
                        If Qty < 0.01 And CalledBy = 1 Then
                            WaterEval = "490|491^" & elmName & " at line number: " & lineNumber & " (Lượng hàng xuất không được nhỏ hơn: 0.01);"
                        End If
                    End If
                    .Close()
                End With
            Case "GAS1", "GAS2"
                If CalledBy = 1 Then
                    accElm = frmitem("elmCode1")
                    ' Check price
                    RS.Open(QryCheckRW("Select Coalesce(i8,i7),coalesce(i9,i7) From TPRICE Where I='" & CLng(frmcell(accElm, 8, lineNumber)) & "'"))
                    acc = frmcellNum(accElm, 7, lineNumber)
                    If Not RS.EOF Then
                        If acc < RS.Fields(0).Value Then
                            WaterEval = "SALE_PRICE_MIN^at line number: " & lineNumber & ". " & acc & "<" & FMN(RS.Fields(0).Value, 2) & ");"
                        ElseIf acc > RS.Fields(1).Value Then
                            WaterEval = "SALE_PRICE_MAX^at line number: " & lineNumber & ". " & acc & ">" & FMN(RS.Fields(1).Value, 2) & ");"
                        End If
                    Else
                        WaterEval = "SALE_PRICE_NA^at line number: " & lineNumber & ".;"
                    End If
                    RS.Close()
                End If

            ' Codes 401 and 406 also ran the earlier item-list check, and a message from that
            ' check can be replaced here.
            Case "406", "407" ' check gia ban hang 
                If CalledBy = 1 Then
                    accElm = frmitem("elmCode1")
                    ' Check price
                    RS.Open(QryCheckRW("Select Coalesce(i8,i7),coalesce(i9,i7), WaterID From TPRICE Where I='" & CLng(frmcell(accElm, 8, lineNumber)) & "'"))
                    acc = frmcellNum(accElm, 7, lineNumber)
                    accQty = frmcellNum(accElm, 11, lineNumber)
                    If Not RS.EOF Then
                        ' A column 11 value of 11 skips the minimum and maximum test, but the
                        ' water ID comparison still runs.
                        If accQty <> 11 Then
                            If acc < RS.Fields(0).Value Then
                                WaterEval = "SALE_PRICE_MIN^at line number: " & lineNumber & ". " & acc & "<" & FMN(RS.Fields(0).Value, 2) & ");"
                            ElseIf acc > RS.Fields(1).Value Then
                                WaterEval = "SALE_PRICE_MAX^at line number: " & lineNumber & ". " & acc & ">" & FMN(RS.Fields(1).Value, 2) & ");"
                            End If
                        End If
                        If waterID <> RS.Fields(2).Value Then
                            WaterEval &= "401^at line number: " & lineNumber & ");"
                        End If
                    Else
                        WaterEval = "SALE_PRICE_NA^at line number: " & lineNumber & ".;"
                    End If
                    RS.Close()
                End If
            Case "401", "GA1", "GA2"
                If CalledBy = 1 Then
                    accElm = frmitem("elmCode1")
                    ' Check price
                    RS.Open(QryCheckRW("Select Coalesce(i8,i7),coalesce(i9,i7), WaterID From TPRICE Where I='" & CLng(frmcell(accElm, 8, lineNumber)) & "'"))
                    acc = frmcellNum(accElm, 7, lineNumber)
                    If Not RS.EOF Then
                        If acc < RS.Fields(0).Value Then
                            WaterEval = "SALE_PRICE_MIN^at line number: " & lineNumber & ". " & acc & "<" & FMN(RS.Fields(0).Value, 2) & ");"
                        ElseIf acc > RS.Fields(1).Value Then
                            WaterEval = "SALE_PRICE_MAX^at line number: " & lineNumber & ". " & acc & ">" & FMN(RS.Fields(1).Value, 2) & ");"
                        End If
                        If waterID <> RS.Fields(2).Value Then
                            WaterEval &= "401^at line number: " & lineNumber & ");"
                        End If
                    Else
                        WaterEval = "SALE_PRICE_NA^at line number: " & lineNumber & ".;"
                    End If
                    RS.Close()
                End If
            Case "WS1"
                If CalledBy = 1 Then
                    If ET = 9 Then
                        ' For ET=9, the line's range must lie inside one SE2 or SE5 row with
                        ' E=10031, or inside a WS5 row, with the same water, DstID and i5. The
                        ' error text carries the query string.
                        SE5Itm = "(((T='SE2' Or T='SE5') And E=10031) Or T='WS5')"
                        accFrom = frmcellNum(elm, 2, lineNumber)
                        accTo = frmcellNum(elm, 3, lineNumber)
                        accI5 = frmcellNum(elm, 5, lineNumber)
                        qryStr = "Select TR.I From " & trtab & " TR Where " & SE5Itm & " And WaterID=" & waterID & " And DstID=" & dstID & " And i5=" & accI5 & " And i2<=" & accFrom & " And i3>=" & accTo
                        RS.Open(QryCheckRW(qryStr))
                        If RS.EOF Then
                            WaterEval = "INV_O_R^" & elmName & " (line number: " & lineNumber & ")" & qryStr & ";"
                        End If
                        RS.Close()
                    End If
                End If
        End Select

        ' Kiem tra so luong ton 
        InventoryTest = UCase(trTypeCode) = "SE1" Or _
                        (UCase(trTypeCode) = "SE2" Or UCase(trTypeCode) = "SE3") And elm = "10031" Or _
                        UCase(trTypeCode) = "SE5"

        IsWS5 = UCase(trTypeCode) = "WS5"

        ' By the same precedence, this reads as InventoryTest Or (WS5 And column 4 = "11").
        ChangeAble = InventoryTest Or IsWS5 And frmcell(elm, 4, lineNumber) = "11"
        TakeAble = (UCase(trTypeCode) = "SE2" Or UCase(trTypeCode) = "SE3") And elm = "1003" Or _
                   UCase(trTypeCode) = "SE4"
        WS1CanCtrl = UCase(trTypeCode) = "WS1" And elm = "10031"

        ' Khong kiem tra neu kiem tra hang khuyen mai/Hang hoa bi do
        TakeAble = TakeAble Or WS1CanCtrl And (frmitem("src10031") = "-1" Or frmitem("src10031") = "-2")

        ' Kiểm tra số lượng tồn hàng hóa

        ' Net to take
        NetTk_CaseSE2_SE3 = "(T='SE1' Or (T='SE2' Or T='SE3') And E=10031 Or T='WS5' And i4=11 Or T='SE5')"

        ' To take
        Tk_CaseSE2_SE3 = "((T='SE2' Or T='SE3') And E=1003 Or T='WS1' And E=10031 And SrcID<0 Or T='SE4')"
        ' These checks run only when CalledBy is 1. ChangeAble takes precedence, so a line that is
        ' both ChangeAble and TakeAble gets only the overlap check.
        If CalledBy = 1 Then
            If ChangeAble Then
                ' Net return
                accFrom = frmcellNum(elm, 2, lineNumber)
                accTo = frmcellNum(elm, 3, lineNumber)
                ' A stored i2..i3 overlaps the new range when it contains accFrom, contains accTo,
                ' or has i2 inside the new range. Against 100-199, the ranges 150-250, 50-120 and
                ' 50-250 each overlap. With accFrom greater than accTo, the third test never
                ' matches. The message reports the first overlapping range found.
                qryStr = "Select i2, i3 From " & trtab & " Where " & NetTk_CaseSE2_SE3 & " And WaterID=" & waterID & " And dstID=" & dstID & " And i5=" & CLng(frmcell(elm, 5, lineNumber)) & " And (" & _
                                                             " i2<=" & accFrom & " And i3>=" & accFrom & " Or" & _
                                                             " i2<=" & accTo & " And i3>=" & accTo & " Or" & _
                                                             " i2>=" & accFrom & " And i2<=" & accTo & ")" & _
                                                         IIf(batch = "", "", " And B<>" & batch)
                RS.Open(QryCheckRW(qryStr))
                If Not RS.EOF Then
                    WaterEval = "INV_I_R^" & elmName & " (line number: " & lineNumber & ". Range=" & CLng(RS.Fields(0).Value) & "-" & CLng(RS.Fields(1).Value) & ");"
                End If
                RS.Close()
            Else
                If TakeAble Then
                    ' Net Return
                    accFrom = frmcellNum(elm, 2, lineNumber)
                    accTo = frmcellNum(elm, 3, lineNumber)
                    ' The whole new range must fit inside one matching row. Unlike the other range
                    ' queries, this one has no batch exclusion.
                    qryStr = "Select TR.I From " & trtab & " TR Where " & NetTk_CaseSE2_SE3 & " And WaterID=" & waterID & " And DstID=" & dstID & " And i5=" & CLng(frmcell(elm, 5, lineNumber)) &
                                                                 " And i2<=" & accFrom & " And i3>=" & accTo
                    RS.Open(QryCheckRW(qryStr))
                    If RS.EOF Then
                        WaterEval = "INV_O_R^" & elmName & " (line number: " & lineNumber & ");"
                    End If
                    RS.Close()

                    ' Return to take
                    If WaterEval = "" Then
                        ' Runs only after the containment check passed, and rejects any overlap
                        ' with already-taken ranges outside this batch.
                        qryStr = "Select TR.I From " & trtab & " TR Where " & Tk_CaseSE2_SE3 & " And WaterID=" & waterID & " And DstID=" & dstID & " And i5=" & CLng(frmcell(elm, 5, lineNumber)) & " And (" & _
                                                                     " i2<=" & accFrom & " And i3>=" & accFrom & " Or" & _
                                                                     " i2<=" & accTo & " And i3>=" & accTo & " Or" & _
                                                                     " i2>=" & accFrom & " And i2<=" & accTo & ")" & _
                                                                 IIf(batch = "", "", " And B<>" & batch)
                        RS.Open(QryCheckRW(qryStr))
                        If Not RS.EOF Then
                            WaterEval = "INV_U_R^" & elmName & " (line number: " & lineNumber & ");"
                        End If
                        RS.Close()
                    End If

                End If
            End If
        End If

        ' Kiem tra so lieu ton kho
        If InventoryCheck Then
            If TrDir = 1 Then
                If Not isUserRole("N") Then
                    With RS
                        ' Sums -Dir*i6 over rows dated before TrDate for this destination and
                        ' water at Invlevel 3. Example: a row with Dir -1 and i6 50, plus a row
                        ' with Dir 1 and i6 20, sums to 30, so a line quantity of 40 gives SI_NEG.
                        ' Users with role "N" skip this check.
                        .Open(QryCheckRW("Select Sum(-Dir*i6) From " & trtab & " Where dstID=" & dstID & " And D<" & TrDate & " And waterID=" & waterID & " And Invlevel=3"))
                        If CDblNull(RS.Fields(0).Value) < CDbl(RemNumSepr(frmcell(elm, 6, lineNumber))) Then
                            WaterEval = "SI_NEG^" & elmName & " (line: " & lineNumber & ", tồn kho: " & FMNull(RS.Fields(0).Value, 1) & ");"
                        End If
                        .Close()
                    End With
                End If
            End If
        End If
    End Function

End Module

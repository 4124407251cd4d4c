Imports BOSG
Imports JALBEZA
Imports BosBase
Imports System.Web

Partial Public Module EvalTR

    ''' <summary>
    ''' Checks a transaction before it is saved and queues extra SQL for the caller. It returns ""
    ''' when the checks pass, otherwise "@;" followed by a message. Form values come from
    ''' frmitem/frmcell, and lookups go through the shared RS recordset, which each branch opens and
    ''' closes so the next branch can reuse it. Statements are appended to followupSQL with "Œ¿"
    ''' between them and often carry the [=BATCH] token, so nothing is run against the batch here.
    ''' creditarea may be overwritten by the credit check.
    ''' </summary>
    Public Function BeforeUpdateEval(ByRef RS As ADODB.Recordset, trtab As String, _
                            trTypeCode As String, WShift As String, IsEdit As Boolean, _
                            ByRef Batch As Long, ByRef followupSQL As String, _
                            ByRef elmTotalsAmt() As Double, ByRef elmTotalsDisp() As Double, _
                            ByRef mainwaters() As String, ByRef creditarea As String, _
                            ByRef TrDate As Long, ByRef EditTrDate As Long, ByRef TSQL As String) As String
        ' mErrorS is the result. Some checks below run only while it is empty and others overwrite
        ' it, so when several checks fail, the message comes from the last check that writes it.
        Dim mErrorS As String = "", tmpS As String = "", mStr1 As String = ""
        Dim i As Integer, k As Integer, mline As Integer
        Dim IsFound As Boolean, mSheetIndex As String, RStat As Integer
        Dim Quantity As Long, tmpS3 As Long
        Dim x2S() As String, y2S() As String, y2D() As Double
        Dim v7 As Long

        Dim usercredit As clsCustCredit
        Dim mList As String, creditAreas As String

        Dim lastdate As Double
        Dim mCredGrace As Double
        Dim mSPerson As String, trggl As Double

        ' mCount is the number of distinct product codes collected into x2S/y2D for 412C. It
        ' starts at 0, so slot 0 of those arrays is never used.
        Dim mCount As Integer
        ' Keeps the WShift of the last matched 412C source row. That value goes into the queued
        ' update, so with several products the last lookup wins.
        Dim ar_wshift As Double = 0

        Dim logprefix As String
        Dim sqls() As String, subsqls() As String
        Dim ZaltalioTxnId As String, paymode As String, itemNo As String, itemParam As String
        Dim itemQty As Double, itemTOV As String, orgWaterId As String
        Dim AyCode As String
        Dim u4SQL As String, logSeq As String

        Dim sql As String

        'Kiem tra ngay chung tu co hop le voi ngay mo ca hay khong
        If WShift <> "" AndAlso UCase(trTypeCode) <> "WS5" Then
            ' Shift date window, skipped for WS5 and when no shift is given. TrDate is compared
            ' directly with the stored WDate and CloseDate, so all three must use the same numeric
            ' date scale.
            RS.Open(localsetting.QryCheckRW("Select WDate, CloseDate From WShift Where I=" & WShift)) 'KHOA BANG
            ' A TrDate before the opening date fails. A NULL CloseDate means the shift is still
            ' open, so there is no upper bound.
            If TrDate < RS.Fields(0).Value Then
                mErrorS = "@;Ngày chứng từ không được nhỏ hơn ngày mở ca (" & localsetting.DateTimeStrVN(RS.Fields(0).Value) & ")"
            ElseIf Not IsDBNull(RS.Fields(1).Value) Then
                If TrDate > RS.Fields(1).Value Then mErrorS = "@;Ngày chứng từ không được lớn hơn ngày đóng ca (" & localsetting.DateTimeStrVN(RS.Fields(1).Value) & ")"
            End If
            RS.Close()
        End If
        ' The type code is upper-cased once for this Select. The 412 test inside the credit block
        ' compares trTypeCode as passed, so it matches only upper-case input.
        Dim lTrTypeCode = UCase(trTypeCode)
        Select Case lTrTypeCode
            Case "491"
                ' Closing a shift (491) is not validated here. It only queues setting CloseDate to
                ' TrDate and WStatus=1 on that shift.
                followupSQL &= "Update WShift Set CloseDate=" & TrDate & ", WStatus=1 Where I='" & WShift & "'" & "Œ¿"

            Case "SE1", "SE2", "SE3", "SE4", "SE5", "WS5", "WS1"
                '--- Kiem tra seri ----
                If UCase(trTypeCode) = "WS1" Then
                    ' WS1 always uses sheet 10031, skipped when its src item is "-1". The first
                    ' non-empty line updates the current POS's SeriNumber row with its code and
                    ' column 2 number. The update applies only if that code is an InvMaster entry
                    ' with SEType=1. Exit For stops after that first line.
                    mSheetIndex = "10031"
                    If frmitem("src" & mSheetIndex) <> "-1" Then
                        For i = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex))
                            tmpS = mdef.ExtractCodePart(frmcell(mSheetIndex, 0, i))
                            If tmpS <> "" Then
                                followupSQL &= "Update SeriNumber Set Seri='" & Replace(tmpS, "'", "''") & "', num=" & frmcellNum(mSheetIndex, 2, i) & " Where POS=" & HttpContext.Current.Session("U_POS") & " And '" & Replace(tmpS, "'", "''") & "' In (Select C From InvMaster Where SEType=1)" & "Œ¿"
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' For the other serial types, the sheet to scan is whatever sheet id elmCode1
                    ' holds.
                    mSheetIndex = frmitem("elmCode1") 'So thu tu phieu nay trong giao dien
                End If
                For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex) - 1)
                    If frmcell(mSheetIndex, 0, mline) <> "" Then
                        Quantity = frmcellNum(mSheetIndex, 2, mline)
                        tmpS3 = frmcellNum(mSheetIndex, 3, mline)
                        For i = mline + 1 To CInt(frmitem("waterMaxLines" & mSheetIndex))
                            If frmcell(mSheetIndex, 0, i) = frmcell(mSheetIndex, 0, mline) Then 'Nhung dong nam duong nhau
                                Dim Quantity2 As Long = frmcellNum(mSheetIndex, 2, i)
                                Dim tmpS2 As Long = frmcellNum(mSheetIndex, 3, i)
                                If (Quantity2 >= Quantity And Quantity2 <= tmpS3) Or (tmpS2 >= Quantity And tmpS2 <= tmpS3) Or (Quantity >= Quantity2 And Quantity <= tmpS2) Then
                                    mErrorS = "@;Không cho phép nhập dãy số trùng nhau (dòng " & mline & " và " & i & ");"
                                    ' Leaves only the inner loop. The test after it stops the
                                    ' outer loop so the first overlap found is reported.
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If mErrorS <> "" Then Exit For
                Next

                '--- Kiem tra seri ----
            Case "412C"
                ' 412C sums column 6 per distinct product code. The codes and sums go into slots
                ' 1..mCount of x2S and y2D, which hold up to 100 codes.
                ReDim x2S(100), y2D(100)
                mSheetIndex = frmitem("elmCode1") 'So thu tu phieu nay trong giao dien
                For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex) - 1)
                    If frmcell(mSheetIndex, 0, mline) <> "" Then
                        tmpS = mdef.ExtractCodePart(frmcell(mSheetIndex, 0, mline))
                        IsFound = False
                        ' Linear search of the codes gathered so far. Example: lines A 10, B 5, A
                        ' 3 give x2S = A, B and y2D = 13, 5.
                        For v7 = 1 To mCount
                            If x2S(v7) = tmpS Then
                                y2D(v7) += CDbl(frmcellNum(mSheetIndex, 6, mline))
                                IsFound = True : Exit For
                            End If
                        Next
                        If Not IsFound Then
                            mCount += 1 : x2S(mCount) = tmpS : y2D(mCount) = CDbl(frmcellNum(mSheetIndex, 6, mline))
                        End If
                    End If
                Next

                ' Each summed product must match a row of the source document (N equal to the src
                ' item of elmCode1) for the same product code whose i6 equals the summed quantity.
                ' The first product without a match stops the loop with an error.
                For mline = 1 To mCount
                    RS.Open(localsetting.QryCheckRW("Select TR.I,WShift From " & trtab & " TR Inner Join v_Pa On waterID=v_Pa.I Where TR.N='" & Replace(frmitem("src" & frmitem("elmCode1")), "'", "''") & "' And v_Pa.C='" & Replace(x2S(mline), "'", "''") & "' And i6=" & y2D(mline)))
                    If RS.EOF Then
                        mErrorS = "@;Mã hàng hóa " & x2S(mline) & " không khớp với chứng từ chốt tạm!"
                        RS.Close() 'Ok
                        Exit For
                    Else
                        ar_wshift = RS.Fields("WShift").Value
                    End If
                    RS.Close() 'Ok
                Next

                ' When every product matched, followupSQL is assigned, not appended, so any SQL
                ' passed in is discarded. The batch rows are rewritten as type 412 with the BOS.TT
                ' id and the shift from ar_wshift, and the source document rows for this POS are
                ' deleted.
                If mErrorS = "" Then
                    RS.Open("Select I From BOS.TT Where C='412'")
                    followupSQL = "Update " & trtab & " Set B=-I,SrcID=i8,src=i8,T='412',TT=" & RS.Fields(0).Value & ",E=412,Wshift=" & ar_wshift & " Where B=[=BATCH]" & "Œ¿"
                    followupSQL &= "Delete From " & trtab & " Where N='" & Replace(frmitem("src" & frmitem("elmCode1")), "'", "''") & "' And DstID=" & HttpContext.Current.Session("U_POS") & "Œ¿"
                    RS.Close()
                End If
            Case "G101", "Z002"
                ' This also replaces whatever followupSQL held on entry.
                followupSQL = "Update " & trtab & " Set SrcID=i8,src=i8 Where B=[=BATCH]" & "Œ¿"
            Case "411" 'kiem tra ton tai hang hoa tren luoi
                ' Type 411 needs at least one non-empty product line in sheet elmCode1, otherwise
                ' the save is refused.
                mSheetIndex = frmitem("elmCode1") 'So thu tu phieu nay trong giao dien
                Dim check As Boolean = False
                For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex))
                    If frmcell(mSheetIndex, 0, mline) <> "" Then
                        check = True
                        Exit For
                    End If
                Next
                If Not check Then
                    mErrorS = "@;Cần nhập hàng hóa vào tab(Tiền hàng)!"
                End If
            Case "Z011", "Y011"
                ' Each line's contract (column 11) must exist. Its CAcct must equal the code in
                ' the line's waterClass item, and its customer code must equal column 0. Y011
                ' reads the MD. copy of CustContract. RS is closed on every exit path, and the
                ' first failing line stops the loop.
                mSheetIndex = frmitem("elmCode1")
                For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex) - 1)
                    If frmcell(mSheetIndex, 0, mline) <> "" Then
                        RS.Open("Select CAcct, v_Customer.C From " & IIf(UCase(trTypeCode) = "Y011", "MD.", "") & "CustContract " & _
                                "Inner Join v_Customer On Cust=v_Customer.I " & _
                                "Inner Join MD.CreditArea On Role=CreditArea.I Where CustContract.I='" & Replace(frmcell(mSheetIndex, 11, mline), "'", "''") & "'")

                        If Not RS.EOF Then
                            If mdef.ExtractCodePart(frmitem("waterClass" & mSheetIndex & "_" & mline)) <> mdef.StrNull(RS.Fields(0).Value) Then
                                mErrorS = "@;Số hợp đồng không khớp với Loại hình công nợ. Dòng " & mline & "."
                                RS.Close() 'Ok
                                Exit For
                            End If
                            If mdef.ExtractCodePart(frmcell(mSheetIndex, 0, mline)) <> mdef.StrNull(RS.Fields(1).Value) Then
                                mErrorS = "@;Số hợp đồng không khớp với mã khách. Dòng " & mline & "."
                                RS.Close() 'Ok
                                Exit For
                            End If
                        Else
                            mErrorS = "@;Không tìm thấy hợp đồng. Dòng " & mline & "."
                            RS.Close()
                            Exit For
                        End If
                        RS.Close() 'Ok
                    End If
                Next
            Case "IVX"
                'Check linkrefs
                If frmitem("linkrefs") <> "" Then
                    ' linkrefs is a ";"-separated list of "id:amt:amtVat" entries. Amounts are
                    ' parsed and printed with the invariant culture, so the decimal point stays a
                    ' dot whatever the server culture is. Example: "15:1000.5:100.05" queues
                    ' Values(15,[=BATCH],1000.5,100.05). An entry with fewer than three parts or a
                    ' non-numeric id throws.
                    x2S = Split(frmitem("linkrefs"), ";")
                    For k = 0 To UBound(x2S)
                        y2S = Split(x2S(k), ":")
                        followupSQL &= "Insert Into IVXLinks(TRXI,IVB,Amt,AmtVat) Values(" & CLng(y2S(0)) & ",[=BATCH]," & Double.Parse(y2S(1), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Double.Parse(y2S(2), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture) & ")" & "Œ¿"
                    Next
                Else
                    ' Without linkrefs, a new IVX passes but editing one is refused.
                    If IsEdit Then
                        mErrorS = "@;Không cho phép sửa hóa đơn IVX."
                    End If
                End If
        End Select

        ' When editing WS3, child transactions are found as rows whose RefI points at a row of
        ' this batch. Each child's pump code must still appear in sheet elmCode2, otherwise the
        ' edit is refused because an item would change under a dependent document.
        If UCase(trTypeCode) = "WS3" Then
            If IsEdit Then
                RS.Open(localsetting.QryCheckRW("Select Pump.C As PumpCode From " & trtab & " T1 Inner Join " & trtab & " T2 On T1.I = T2.RefI Inner Join Pump On T2.WaterID=Pump.I Where T1.B=" & Batch))
                If Not RS.EOF Then
                    mSheetIndex = frmitem("elmCode2") 'So thu tu phieu nay trong giao dien

                    ' The loop stops at the first missing pump code. RS is closed below whether or
                    ' not rows were found.
                    Do While Not RS.EOF()
                        IsFound = False
                        For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex))
                            If CStr(RS.Fields("PumpCode").Value) = mdef.ExtractCodePart(frmcell(mSheetIndex, 0, mline)) Then
                                IsFound = True
                                Exit For
                            End If
                        Next
                        If Not IsFound Then
                            mErrorS = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)"
                            Exit Do
                        End If
                        RS.MoveNext()
                    Loop
                End If
                RS.Close()
            End If
        End If

        ' The same child-transaction guard for the codes passed to SetORIndex, but matched by
        ' product id. Each child WaterID must equal mainwaters at some line index of sheet
        ' elmCode1.
        If mdef.SetORIndex(UCase(trTypeCode), "V422", "V423", "411", "412") > 0 Then
            If IsEdit Then
                RS.Open(localsetting.QryCheckRW("Select T2.WaterID, T2.I6 As Qty From " & trtab & " T1 Inner Join " & trtab & " T2 On T1.I = T2.RefI Where T1.B=" & Batch))
                If Not RS.EOF Then
                    mSheetIndex = frmitem("elmCode1") 'So thu tu phieu nay trong giao dien

                    Do While Not RS.EOF()
                        IsFound = False
                        For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex))
                            If RS.Fields("WaterID").Value = mainwaters(mline) Then
                                IsFound = True
                                Exit For
                            End If
                        Next
                        If Not IsFound Then
                            mErrorS = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)"
                            Exit Do
                        End If
                        RS.MoveNext()
                    Loop
                End If
                RS.Close()
            End If
        End If

        '--- Check for bill exceed treshold ---
        If mErrorS = "" AndAlso creditarea <> "" AndAlso UCase(trTypeCode) <> "412C" AndAlso UCase(trTypeCode) <> "Z002" _
            AndAlso UCase(trTypeCode) <> "CK1" AndAlso UCase(trTypeCode) <> "IV2" Then
            mStr1 = HttpContext.Current.Session("U_POS")
            tmpS = mdef.ExtractCodePart(frmitem("src" & frmitem("elmCode1")))
            ' A JSON payload is built with < and > standing for quotes, and they are swapped at
            ' the Replace step. Example with one line P1 qty 20:
            ' {"PLXID":"-1",...,"TRXLines":[{"ProductCode":"P1","Price":"-1","Qty":"20","SubTotal":"-1"}]}.
            ' Any < or > inside a code would also become a quote.
            mList = "{<PLXID>:<-1>,<CompanyCode>:<-1>,<POSCode>:<-1>,<TRXDate>:<" & TrDate & ">,<CreditArea>:<" & creditarea & ">,<TRXLines>:["
            mSheetIndex = frmitem("elmCode1") 'So thu tu phieu nay trong giao dien
            For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex))
                If frmcell(mSheetIndex, 0, mline) <> "" Then
                    mList &= "{<ProductCode>:<" & mdef.ExtractCodePart(frmcell(mSheetIndex, 0, mline)) & ">,<Price>:<-1>,<Qty>:<" & frmcellNum(mSheetIndex, 6, mline) & ">,<SubTotal>:<-1>},"
                End If
            Next
            ' After the loop the text ends with the comma left by the last line. RemoveLastChar is
            ' applied before "]}" closes the array.
            mList = mdef.RemoveLastChar(mList) & "]}"
            mList = Replace(Replace(mList, "<", Chr(34)), ">", Chr(34))

            ' The checker gets the payload, the shared RS, the POS, the customer code, the
            ' transaction total elmTotalsDisp(1) and the table. When editing, it also gets a
            ' filter that leaves out this batch so the document is not counted against itself.
            usercredit = New clsCustCredit(mList, RS, mStr1, tmpS, elmTotalsDisp(1), trtab, IIf(IsEdit, " And B<>" & Batch, "")) 'Cho phep phat sinh ca chung tu hien tai
            ' mErrorS is cleared so only the checker's message is used. Its return value replaces
            ' creditarea, and a non-zero RStat becomes an error, using the checker's text if it
            ' gave one and otherwise the numeric code.
            creditAreas = "" : mErrorS = ""
            creditarea = usercredit.mCreditCheck(creditAreas, RStat, mErrorS)
            If RStat <> 0 Then
                If mErrorS <> "" Then
                    mErrorS = "@;" & mErrorS
                Else
                    mErrorS = "@;Error Code: " & RStat
                End If
            End If
            usercredit.Close() : usercredit = Nothing
            If trTypeCode = "412" Then
                ' An edited 412 that already has an IVXLinks row is refused, and the message
                ' carries the invoice batch number.
                If IsEdit Then
                    RS.Open("Select IVXLinks.IVB From " & trtab & " TR Inner Join IVXLinks On TR.I=TRXI Where TR.B=" & Batch)
                    If Not RS.EOF Then
                        mErrorS = "@;Chứng từ đã xuất hóa đơn (IVX #" & RS.Fields(0).Value & "). Không cho phép sửa."
                    End If
                    RS.Close()
                End If
            End If
        End If
        '--- Check for bill exceed treshold ---
        ' For KM01, or KM02 (debit like having limit)
        If UCase(trTypeCode) = "KM01" Or UCase(trTypeCode) = "KM02" Then
            ' KM01 and KM02 read the POS customer's Cust2POS terms for role 2 whose date range
            ' covers TrDate. When several rows match, the one with the highest RISKCATEGORY comes
            ' first and is used.
            mStr1 = HttpContext.Current.Session("U_POS")
            tmpS = Replace(mdef.ExtractCodePart(frmitem("src" & frmitem("elmCode1"))), "'", "''")
            mList = "Select CLimit,CLimitGrace,CPeriodGrace,Stopper From Cust2POS " & _
                    "Inner Join v_Customer On Cust2POS.Cust=v_Customer.I Where DateFrom<=" & TrDate & _
                    " And DateTo+86399>=" & TrDate & " And Cust2POS.Role=2 And Cust2POS.POS=" & mStr1 & " And v_Customer.C='" & tmpS & "' ORDER BY RISKCATEGORY DESC"
            RS.Open(localsetting.QryCheckRW(mList))
            If Not RS.EOF Then
                'check grace
                mSPerson = mdef.StrNull(RS.Fields("Stopper").Value)
                ' The limit is CLimitGrace when it is positive, otherwise CLimit. Stopper selects
                ' which checks run: 1 for the amount, 2 for overdue documents, 3 for both.
                trggl = mdef.CDblNull(RS.Fields(1).Value)

                If trggl > 0 Then
                    lastdate = trggl
                Else
                    lastdate = mdef.CDblNull(RS.Fields(0).Value)
                End If
                mCredGrace = mdef.CDblNull(RS.Fields(2).Value)
                RS.Close() 'Ok
                mSheetIndex = frmitem("elmCode1")
                If mSPerson = "1" Or mSPerson = "3" Then
                    ' The balance is the sum of CnoDr−CnoCr from the GL table, whose name is trtab
                    ' with "T" replaced by "GL". It is filtered by the 5-character account prefix
                    ' from SrcClass, this customer and POS, and Fin=1, and excludes this batch
                    ' when editing. Example: limit 50,000,000, balance 45,000,000, transaction
                    ' 6,000,000 gives −1,000,000, so the save is refused.
                    mList = "Select Sum(CnoDr-CnoCr) From " & Replace(trtab, "T", "GL") & " GL Inner Join v_Customer Cust On Sub=Cust.I " & _
                            "Where " & databasesys.SQLLeft("Acct", 5) & "=" & Left(frmitem("SrcClass" & mSheetIndex), 5) & " And Cust.C='" & tmpS & "' And DstID=" & mStr1 & " And Fin=1" & IIf(IsEdit, " And B<>" & Batch, "")
                    RS.Open(localsetting.QryCheckRW(mList))
                    If lastdate - elmTotalsDisp(1) - mdef.CDblNull(RS.Fields(0).Value) < 0 Then
                        mErrorS = "@;Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=" & mdef.FMN(lastdate) & ", công nợ=" & mdef.FMNull(RS.Fields(0).Value) & _
                                 "/ giao dịch = " & mdef.FMN(elmTotalsDisp(1)) & ")"
                    End If
                    RS.Close()
                End If
                If mSPerson = "2" Or mSPerson = "3" And mErrorS = "" Then
                    ' Overdue check: this customer's earlier documents (InvLevel 3 or 5, or type
                    ' Z002) at this POS with the same SrcClass and credit area. A document counts
                    ' when its i10 is before the form date minus mCredGrace days and its DispAmt
                    ' is not fully offset by CM1 child amounts. The first such document is named
                    ' in the error.
                    mList = "Select TR.D, TR.N From " & trtab & " TR Inner Join v_Customer Cust On TR.srcID=Cust.I " & _
                            "Left Join (Select RefI, Sum(DispAmt) As DispamtChild From " & trtab & " Where T='CM1' And E=4 Group By RefI) ChildTR On TR.I=ChildTR.RefI " & _
                            "Where (InvLevel In (3,5) Or T='Z002') And TR.SysS Is Null And TR.DstId=" & mStr1 & " And Cust.C='" & tmpS & "' And TR.SrcClass=" & frmitem("SrcClass" & mSheetIndex) & " And TR.D<=" & TrDate & " And TR.i9=" & creditarea & _
                            " And TR.i10<" & localsetting.DateParse(localsetting.AyDate(DateAdd("d", -mCredGrace, mdef.ConvDate(mdef.ExtractDatePart(frmitem("TrDate")))))) & " And TR.DispAmt-Coalesce(DispamtChild, 0)>0"
                    RS.Open(localsetting.QryCheckRW(mList)) 'KHOA BANG
                    If Not RS.EOF Then
                        mErrorS = "@;Khách vượt số ngày nợ (due-date + grace) tại cửa hàng (chứng từ vượt hạn mức ngày " & localsetting.DateTimeStrVN(RS.Fields("D").Value) & ", số " & RS.Fields("N").Value & ")"
                    End If
                    RS.Close()
                End If
            Else
                ' With no Cust2POS row, no limit checks apply to KM01/KM02.
                RS.Close()
            End If
        End If

        ' POS sale-log linking. SaleLogSQL is URL-decoded, the session and shift tokens are filled
        ' in, and it is split on "Œ¿". Each record holds eight "^"-separated fields: txn id, pay
        ' mode, item id, original product code, parameter column, amount, quantity and an SQL
        ' template.
        If mdef.getGlobalVar("APPLOCATION") = "POS" Then

            If Not String.IsNullOrEmpty(frmitem("SaleLogSQL")) Then

                If Not String.IsNullOrEmpty(frmitem("HDRINPUT2")) Then 'has supporter_json line 2

                    logprefix = HttpUtility.UrlDecode(frmitem("SaleLogSQL"))

                    logprefix = mdef.ReplaceM(logprefix, "[=CC]", "[=POS]", "[=WSHIFT]", "[=SYSU]", "[=SYSD]", "[=SYSV]", "[=SYSS]",
                        HttpContext.Current.Session("U_Company"), HttpContext.Current.Session("U_POS"), WShift, HttpContext.Current.Session("U_ID"), TrDate, "1", "null")

                    ' The key is a U4 update text with a {0} slot. The value counts how many log
                    ' records matched that same line filter, and that count is written into U4.
                    Dim counter As New Dictionary(Of String, Integer)()

                    sqls = Split(logprefix, "Œ¿")
                    For i = 0 To sqls.Length - 1
                        If String.IsNullOrEmpty(sqls(i)) Then Continue For

                        subsqls = Split(sqls(i), "^")
                        ' Round-tripping through Decimal normalises the id, for example "00123"
                        ' becomes "123". Non-numeric text throws.
                        ZaltalioTxnId = CStr(CDec(subsqls(0)))
                        paymode = subsqls(1)
                        itemNo = subsqls(2)
                        orgWaterId = mdef.ExtractCodePart(subsqls(3))
                        itemParam = subsqls(4)
                        itemTOV = subsqls(5)
                        itemQty = CDbl(subsqls(6))
                        sql = subsqls(7)

                        ' A log is refused if a SaleLog row already has this txn id, company and
                        ' POS with the same pay method. For types other than 492, rows with Module
                        ' 2 also match whatever their pay method. A match jumps to the end, so the
                        ' remaining records are not processed.
                        RS.Open(String.Format("Select ZaltalioRefId From " & IIf(mdef.getGlobalVar("APPLOCATION") = "CENTER", "HQ.", "") & "SaleLog Where txnid = {0} And CC = '{1}' And Pos = {2} And " & _
                        IIf(UCase(trTypeCode) = "492", "PayMethod = {3};", "(COALESCE(Module,1) = 2 Or (COALESCE(Module,1) = 1 and PayMethod = {3}));"), ZaltalioTxnId, HttpContext.Current.Session("U_Company"), HttpContext.Current.Session("U_POS"), CInt(paymode)))

                        If Not RS.EOF Then
                            mErrorS = "@;SALELOG_EXIST^Log đã gán với chứng từ khác (" & mdef.StrNull(RS.Fields("ZaltalioRefId").Value) & ")"
                            If RS.State <> 0 Then RS.Close()

                            GoTo GOTO_LABEL1
                        Else
                            If RS.State <> 0 Then RS.Close()

                            ' paymode is text compared with numeric cases through VB conversion.
                            ' AyCode is the code that a line's parameter column must hold for the
                            ' line to match this record.
                            Select Case paymode
                                Case 2, 3, 4, 29, 39
                                    AyCode = "112714" 'tiền mặt
                                Case 49
                                    AyCode = "112714" 'tiền mặt nhân viên
                                Case 99
                                    AyCode = "112716" 'QR code
                                Case Else
                                    AyCode = "131201" 'tiền khách hàng
                            End Select

                            ' ritem counts the non-empty lines. When there is only one line, the
                            ' AyCode match is waived so that line always qualifies.
                            Dim ritem As Integer = 0
                            'validate số lượng hàng hóa 20201009
                            mSheetIndex = frmitem("elmCode1") 'So thu tu phieu nay trong giao dien
                            If UCase(trTypeCode) = "WS3" Then
                                mSheetIndex = frmitem("elmCode2") 'So thu tu phieu nay trong giao dien
                            End If
                            For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex) - 1)
                                If frmcell(mSheetIndex, 0, mline) <> "" Then
                                    ritem += 1
                                End If
                            Next
                            For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex) - 1)
                                If frmcell(mSheetIndex, 0, mline) <> "" Then

                                    Dim savedItemNo = mdef.ExtractCodePart(frmcell(mSheetIndex, 0, mline))

                                    Dim isMatched As Boolean = True

                                    If Not String.IsNullOrEmpty(itemParam) Then
                                        Dim lineAy = mdef.ExtractCodePart(frmcell(mSheetIndex, itemParam, mline))
                                        isMatched = AyCode = lineAy
                                    End If

                                    'validate số lượng hàng hóa 20201009
                                    If ritem = 1 Then
                                        isMatched = True
                                    End If

                                    ' The first line whose product code equals the record's
                                    ' original code and that passes the AyCode test supplies the
                                    ' values.
                                    If savedItemNo = orgWaterId And isMatched Then

                                        If UCase(trTypeCode) = "WS3" Or UCase(trTypeCode) = "E422" Then
                                            ' For WS3 and E422 the price tokens become null, so
                                            ' the template never keeps them and the SALELOG_INFO
                                            ' error cannot come from them.
                                            sql = mdef.ReplaceM(sql, "[=PRETAXPRICE]", "[=VATRATE]", "[=VATAMT]", "[=ETAX]", "[=PRICE]", "[=PRODUCTAMT]", "null", "null", "null", "null", "null", "null")

                                        Else
                                            Dim taxPriceAmt As String = mdef.RemNumSepr(frmcell(mSheetIndex, 1, mline))
                                            Dim vatPctAmt As String = mdef.RemNumSepr(frmcell(mSheetIndex, 3, mline))
                                            Dim etaxAmt As String = mdef.RemNumSepr(frmcell(mSheetIndex, 4, mline))
                                            Dim proAmt As String = mdef.RemNumSepr(frmcell(mSheetIndex, 7, mline))
                                            ' Column 3 holds VAT either as a fraction or as a
                                            ' percentage. A value below 1 is scaled, so 0.1
                                            ' becomes 10, and −1 means no VAT and becomes 0.
                                            If CDbl(vatPctAmt) < 1 AndAlso CDbl(vatPctAmt) <> -1 Then
                                                vatPctAmt = 100 * CDbl(vatPctAmt)
                                            End If
                                            If CDbl(vatPctAmt) = -1 Then
                                                vatPctAmt = 0
                                            End If

                                            ' The VAT share of the record's amount. Example:
                                            ' column 1 18,000 plus column 4 2,000 gives 20,000,
                                            ' times 100 is 2,000,000. The amount 100,000 over
                                            ' column 7 20,000 gives a ratio of 5. With VAT 10,
                                            ' 2,000,000×5×10/10000 = 10,000. The product amount on
                                            ' the next line is then 100,000 − 10,000 = 90,000.
                                            sql = mdef.ReplaceM(sql, "[=VATAMT]", Math.Round(Math.Round((CDbl(taxPriceAmt) + CDbl(etaxAmt)) * 100, 0) * (CDbl(itemTOV) / CDbl(proAmt)) * CDbl(vatPctAmt) / 10000, 0))
                                            sql = mdef.ReplaceM(sql, "[=PRODUCTAMT]", CDbl(itemTOV) - Math.Round(Math.Round((CDbl(taxPriceAmt) + CDbl(etaxAmt)) * 100, 0) * (CDbl(itemTOV) / CDbl(proAmt)) * CDbl(vatPctAmt) / 10000, 0))
                                            sql = mdef.ReplaceM(sql, "[=DISPAMT]", CDbl(itemTOV))
                                            sql = mdef.ReplaceM(sql, "[=PRETAXPRICE]", "[=VATRATE]", "[=ETAX]", "[=PRICE]", CDbl(taxPriceAmt), CDbl(vatPctAmt), CDbl(etaxAmt), CDbl(proAmt))

                                        End If

                                        ' Only templates that insert into SaleLog queue a U4
                                        ' update. Either way the search stops at the first
                                        ' matching line.
                                        If Not sql.Trim().ToUpper().StartsWith("INSERT INTO SALELOG") Then
                                            Exit For
                                        Else
                                            ' The update targets this batch's rows for the item
                                            ' and sheet. When the line's parameter column matched,
                                            ' it is further narrowed to rows whose i-column holds
                                            ' the BOS.AY id of AyCode.
                                            u4SQL = "Update " & trtab & " Set U4 = {0} Where B=[=BATCH] And WaterId=" & itemNo & " And E=" & mSheetIndex & " "

                                            If Not String.IsNullOrEmpty(itemParam) Then
                                                Dim lineAy = mdef.ExtractCodePart(frmcell(mSheetIndex, itemParam, mline))
                                                If AyCode = lineAy Then
                                                    u4SQL &= "And i" & itemParam & "=(Select I From BOS.AY Where C = N'" & AyCode & "') "
                                                End If
                                            End If

                                            If counter.ContainsKey(u4SQL) Then
                                                counter(u4SQL) += 1
                                            Else
                                                counter.Add(u4SQL, 1)
                                            End If

                                            Exit For

                                        End If
                                    End If

                                End If

                            Next
                        End If

                        ' A price token still in the template means no form line supplied the
                        ' values, so linking stops with SALELOG_INFO.
                        If sql.Contains("[=PRETAXPRICE]") Or sql.Contains("[=VATRATE]") Or sql.Contains("[=ETAX]") Or sql.Contains("[=PRICE]") Or sql.Contains("[=VATAMT]") Or sql.Contains("[=PRODUCTAMT]") Then
                            mErrorS = "@;SALELOG_INFO^Không lấy được thông tin chi tiết cho log bán"
                            If RS.State <> 0 Then RS.Close()
                            GoTo GOTO_LABEL1
                        Else

                            If InStr(sql, "[~@]") > 0 Then

                                ' The [~@] token takes a new number from SaleLog_Seq's identity,
                                ' read back with @@IDENTITY on the same connection. Only the first
                                ' occurrence is replaced, and it gets the number followed by ", ".
                                RS.Open("Insert Into SaleLog_Seq values(GetDate())") 'Tao tran AutoIncrement khong bi rollback
                                RS.Open("Select @@IDENTITY")
                                logSeq = RS.Fields(0).Value
                                RS.Close() 'Ok
                                sql = Replace(sql, "[~@]", logSeq & ", ", 1, 1)

                            End If

                            ' The finished SaleLog statement is queued, followed by removal of
                            ' this txn's SaleLog_Prepare rows other than LogType 9.
                            followupSQL &= sql & "Œ¿"
                            followupSQL &= "Delete From SaleLog_Prepare Where LogType <> 9 And TxnId=" & ZaltalioTxnId & "Œ¿"

                        End If

                        ' This runs inside the record loop, so after each record every U4 update
                        ' collected so far is appended again with its current count.
                        For Each key As String In counter.Keys
                            followupSQL &= String.Format(key, counter(key)) & "Œ¿"
                        Next

                    Next

                    ' After all records, the no-log checks below are skipped.
                    GoTo GOTO_LABEL1

                End If
            End If
        End If

        If mdef.getGlobalVar("APPLOCATION") = "POS" Then
            If String.IsNullOrEmpty(frmitem("SaleLogSQL")) Then

                If String.IsNullOrEmpty(frmitem("HDRINPUT2")) Then 'missing SaleLogSQL but no supporter_json

                    ' Without a sale log or supporter data, a shifted transaction other than WS3
                    ' is checked for a dispenser product.
                    If WShift <> "" AndAlso UCase(trTypeCode) <> "WS3" Then

                        mSheetIndex = frmitem("elmCode1")

                        Dim elmI_InvLevel As String = ""
                        Dim elmI_ElmName As String = ""

                        ' Looks up InvLevel and the element's display name for this type and
                        ' sheet. When no row is found, both stay "" and the InvLevel test below
                        ' fails.
                        RS.Open("Select T2E.InvLevel, Coalesce(T2E.N, TTE.N) As ElmName From BOS.TT Inner Join BOS.T2E On TT.I=T2E.T Inner Join BOS.TTE On TTE.I=T2E.E WHere TT.C='" & UCase(trTypeCode) & "' And TTE.C='" & Replace(mSheetIndex, "'", "''") & "'")
                        If Not RS.EOF Then
                            elmI_InvLevel = mdef.StrNull(RS.Fields("InvLevel").Value)
                            elmI_ElmName = mdef.StrNull(RS.Fields("ElmName").Value)
                        End If
                        RS.Close()

                        Dim moHasDispenser As Boolean = False

                        ' Stops at the first line whose product has Dispenser = 1.
                        For mline = 1 To CInt(frmitem("waterMaxLines" & mSheetIndex) - 1)
                            If frmcell(mSheetIndex, 0, mline) <> "" Then
                                Dim lineItem = mdef.ExtractCodePart(frmcell(mSheetIndex, 0, mline))
                                RS.Open("Select C From v_Pa Where C='" & Replace(lineItem, "'", "''") & "' And Dispenser = 1")
                                If Not RS.EOF Then
                                    moHasDispenser = True
                                End If
                                RS.Close()
                                If moHasDispenser Then Exit For
                            End If
                        Next

                        ' Only elements with InvLevel 3 are checked.
                        If InStr("|3|", "|" & elmI_InvLevel & "|") > 0 Then
                            If moHasDispenser Then
                                ' When the TDHSETTINGS value decompresses to non-empty text, the
                                ' TDH service is queried. An empty value skips the check.
                                Dim mQuerySeverVersion As String = mdef.readsysconfig(RS, "TDHSETTINGS")
                                Dim mServerVersion = BUtils.AyDeCompress(mQuerySeverVersion)
                                If mServerVersion <> "" Then
                                    Dim logresult = jalrero.sock1.TDHExecute(mServerVersion, "17", "", 1, 5, 15, "", "", False)
                                    ' A normal reply means the service could supply pump logs, so
                                    ' saving without one needs a reason in the sheet's Remarks.
                                    ' Given a reason, U4 is set to 0. An error reply sets U4 to −1
                                    ' and lets the save proceed.
                                    If Not jalrero.sock1.IsTDHError(logresult) Then
                                        Dim txtNotepad As String = mdef.getPageStr("Remarks" & mSheetIndex)
                                        If String.IsNullOrEmpty(txtNotepad.Trim) Then
                                            mErrorS = "@;AGAS_DISCONNECT_REMARKS<br>[" & elmI_ElmName & "] --> Trường ghi chú: Cần nhập lý do không gắn log bơm!"
                                        Else
                                            followupSQL &= "Update " & trtab & " Set U4 = 0 Where B=[=BATCH] And E=" & mSheetIndex & " " & "Œ¿"
                                        End If
                                    Else
                                        followupSQL &= "Update " & trtab & " Set U4 = -1 Where B=[=BATCH] And E=" & mSheetIndex & " " & "Œ¿"
                                    End If
                                End If

                            End If
                        End If

                    End If

                End If
            End If
        End If

' Every early exit from the sale-log section lands here with mErrorS already set.
GOTO_LABEL1:

        Return mErrorS

    End Function

End Module

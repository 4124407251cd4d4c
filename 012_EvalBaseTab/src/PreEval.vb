Imports System.Web
Imports ADODB

''' <summary>
''' Holds the pre-save checks for a generic table editor. validate examines one record that is about
''' to be inserted or updated, and validateDelete examines a list of record IDs that are about to be
''' deleted. Both pick their rules by the upper-cased table name and run their lookups through the
''' caller's ADODB.Recordset. Both return message text, and an empty string means no rule objected.
''' Input comes from frmitem for form fields, from cellitem for grid cells, and from the ASP.NET
''' session for U_POS, U_ID, DBYEAR and BACKDATE.
''' </summary>
Public Class PreEval
    ''' <summary>
    ''' Checks a record of table dbtab before it is saved. oldEditID holds the ID of the record
    ''' being edited and is empty for a new record. lineNumber is -1 in single-record form mode;
    ''' otherwise it is the zero-based grid row read through cellitem. RS must arrive closed and
    ''' able to run queries, because each branch opens and closes it in turn. Most branches keep
    ''' assigning validate without stopping, so when several checks fail the caller receives the
    ''' message of the last check that fired.
    ''' </summary>
    Public Function validate(ByRef RS As ADODB.Recordset, dbtab As String, oldEditID As String, lineNumber As Integer) As String
        validate = ""
        Dim BackDate As String = ""
        Dim TaxCode As String = ""
        Dim CheckField As String = ""
        Dim FKVal As String = ""
        Dim isEdit As Boolean = (oldEditID <> "")
        ' isCopy is True only for an edit (non-empty oldEditID) whose form carries an empty isCopy
        ' item. Many branches use it to add an I<>oldEditID filter, so the stored row of the
        ' record being edited is not counted as its own duplicate or overlap. For a new record no
        ' such filter is ever added.
        Dim isCopy As Boolean = (isEdit And CStr(frmitem("isCopy")) = "")

        ' This guard applies to every table. An edited record that still has sysS=100 in dbtab is
        ' refused at once with an early Return, before any table rule runs. Any exception raised
        ' while querying is swallowed, so a failure here never blocks the save and the table rules
        ' below still run.
        If oldEditID <> "" Then
            Try
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select sysS From " & dbtab & " Where I=" & oldEditID & " And sysS=100"))
                If Not RS.EOF Then
                    RS.Close()
                    Return "System-preserved record. No delete/update is permitted!"
                Else
                    RS.Close()
                End If
            Catch ex As System.Exception
            End Try
        End If


        ' The match is on UCase(dbtab), so table names are compared without regard to case. A
        ' table with no Case below passes with an empty result, unless the sysS guard above has
        ' already returned.
        Select Case UCase(dbtab)
            Case "BOS.AY"
                ' Sysadmins may save any BOS.AY record. Everyone else may save one only when the
                ' form's SysS value reads as the string 1.
                If Not BOSG.mdef.issysadmin() Then
                    If CStr(frmitem("SysS")) <> "1" Then
                        validate = "Không được phép sửa xóa tài khoản này"
                    End If
                End If
            Case "MD.COMPANY"
                ' The three tests are chained with ElseIf, so only the first failure is reported.
                ' 12 fails the length test and 1A2 fails the numeric test. 099 passes both but
                ' fails because CInt gives 99, which is below 100. Any three-digit value from 100
                ' to 999 passes.
                If Len(frmitem("C")) <> 3 Then
                    validate = "Mã công ty nội bộ phải là 3 ký tự số"
                ElseIf Not IsNumeric(frmitem("C")) Then
                    validate = "Mã công ty nội bộ phải là số"
                ElseIf CInt(frmitem("C")) < 100 Then
                    validate = "Mã công ty nội bộ phải bắt đầu từ số 100"
                End If
            Case "SYSPARAMS"
                ' Runs only when SetORIndex returns a non-negative value for the upper-cased
                ' parameter code checked against the two period-opening names. It then requires a
                ' MD.Sysparams row whose C equals the last four characters of the submitted
                ' sysvalue; without such a row the save is refused.
                If BOSG.mdef.SetORIndex(UCase(frmitem("C")), "FIN.PERIOD.OPEN.FROM", "FIN.PERIOD.OPEN.TO") >= 0 Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select C From MD.Sysparams Where C='" & Right(frmitem("sysvalue"), 4) & "'"))
                    If RS.EOF Then
                        validate = "Chưa cấu hình năm tài chính cho giá trị: " & frmitem("sysvalue") & ". Contact Admin!"
                    End If
                    RS.Close()
                End If
            Case "POS"
                ' For an edit, any POS record with an ID below 1000 is refused. CInt here requires
                ' oldEditID to be numeric text.
                If oldEditID <> "" Then
                    If CInt(oldEditID) < 1000 Then
                        validate = "This is system built-in record. Cannot be modified"
                    End If
                Else
                    If CStr(frmitem("POSType")) = "-1" Then
                        'Only allow one POS origin
                        RS.Open("Select Count(I), POSType From POS Where POSType In (-1, 8) Group By POSType")
                        Do While Not RS.EOF
                            If RS.Fields(0).Value > 0 Then validate = "System allows one POS of this type only."
                            RS.MoveNext()
                        Loop
                        RS.Close()
                    End If
                End If
            Case "BOS.T2E"
                ' A ticked DSUse (form value 1) requires DSTab to be filled.
                If CStr(frmitem("DSUse")) = "1" And frmitem("DSTab") = "" Then validate = "DS Tab must be given value if DS use is checked!"
            Case "MD.USERS"
                ' Record ID 0 is the built-in administrator: its login name may be saved only if
                ' it still equals administrator in any letter case. For any other edit made by a
                ' session user whose U_ID is not 0, a target row with SysU=0 is refused. New user
                ' records are not checked here.
                If oldEditID = "0" Then 'Admin the only posted login name
                    If LCase(CStr(frmitem("C"))) <> "administrator" Then validate = "Built-in Administrator login name cannot be changed!"
                ElseIf oldEditID <> "" And HttpContext.Current.Session("U_ID") <> 0 Then
                    RS.Open("Select I From MD.Users Where SysU=0 And I=" & oldEditID)
                    If Not RS.EOF Then
                        validate = "Cannot change administrator-created users!"
                    End If
                    RS.Close()
                End If
            Case "WSHIFTSTAFF"
                Dim WSID As String
                Dim POSSTART As Long
                Dim POSEND As Long
                Dim WSDATE As Long
                ' The parent shift ID comes from the FK form item. For a new row whose FK is
                ' empty, it falls back to the form field named cell, then the row number, then 2,
                ' so grid row 3 reads cell32.
                WSID = frmitem("FK")
                If oldEditID = "" Then
                    If WSID = "" Then WSID = frmitem("cell" & lineNumber & "2")
                    ' WSDATE keeps its initial 0 when no shift with that ID belongs to the
                    ' session's U_POS. If both period bounds are set, that 0 falls below POSSTART
                    ' and the row is refused.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select WDATE From WShift Where I=" & WSID & " And POS=" & HttpContext.Current.Session("U_POS")))
                    If Not RS.EOF Then
                        WSDATE = RS.Fields(0).Value
                    End If
                    RS.Close()
                    ' Reads the PERPOSTFROM and PERPOSTTO system parameters whose paramClass
                    ' equals the C of the session's POS. Each row overwrites the matching bound,
                    ' so when one name has several rows the last row read wins. A name with no row
                    ' leaves its bound at 0.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select Sysparams.C, SysValue, POS.C From SysParams Inner Join POS On paramClass=POS.C Where Sysparams.C In ('PERPOSTFROM','PERPOSTTO') And SysValue is Not Null And POS.I In (" & HttpContext.Current.Session("U_POS") & ")"))
                    Do While Not RS.EOF
                        If RS.Fields(0).Value = "PERPOSTFROM" Then
                            POSSTART = RS.Fields(1).Value
                        Else    'case perposto
                            POSEND = RS.Fields(1).Value
                        End If
                        RS.MoveNext()
                    Loop
                    RS.Close()
                    ' The period window is enforced only when both bounds are positive. The upper
                    ' bound is widened by 86399: with POSSTART 1000 and POSEND 2000, a WSDATE from
                    ' 1000 through 88399 is accepted, while 999 or 88400 is refused.
                    If POSSTART > 0 And POSEND > 0 Then
                        If WSDATE >= POSSTART And WSDATE <= POSEND + 86399 Then
                            validate = ""
                        Else
                            validate = "Đã khóa kỳ kế toán, không cho thêm!"
                        End If
                    End If
                Else
                    ' For an edit, the shift date is found through the stored row's FK rather than
                    ' through the form. The shift checked is therefore the one the row already
                    ' belongs to. The period test that follows matches the insert path except for
                    ' its message.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select WDATE From WShift Where I In (Select FK From WShiftStaff Where I=" & oldEditID & ") And POS=" & HttpContext.Current.Session("U_POS")))
                    If Not RS.EOF Then
                        WSDATE = RS.Fields(0).Value
                    End If
                    RS.Close()
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select Sysparams.C, SysValue, POS.C From SysParams Inner Join POS On paramClass=POS.C Where Sysparams.C In ('PERPOSTFROM','PERPOSTTO') And SysValue is Not Null And POS.I In (" & HttpContext.Current.Session("U_POS") & ")"))
                    Do While Not RS.EOF
                        If RS.Fields(0).Value = "PERPOSTFROM" Then
                            POSSTART = RS.Fields(1).Value
                        Else    'case perposto
                            POSEND = RS.Fields(1).Value
                        End If
                        RS.MoveNext()
                    Loop
                    RS.Close()
                    If POSSTART > 0 And POSEND > 0 Then
                        If WSDATE >= POSSTART And WSDATE <= POSEND + 86399 Then
                            validate = ""
                        Else
                            validate = "Đã khóa kỳ kế toán, không cho chỉnh sửa!"
                        End If
                    End If
                End If
            Case "WSHIFT"
                ' Opening a new shift runs these checks in order. First, the count of open shifts
                ' (WStatus=0, Ca>0) for the session's POS must stay below the MAXWSOPEN global:
                ' with MAXWSOPEN 3 and three open shifts, the save is refused. CDblNull is applied
                ' to the count before the comparison.
                If oldEditID = "" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where WStatus=0 And Ca>0 And POS=" & HttpContext.Current.Session("U_POS")))
                    If BOSG.mdef.CDblNull(RS.Fields(0).Value) >= CInt(BOSG.mdef.getGlobalVar("MAXWSOPEN")) Then
                        validate = "Không được mở quá " + BOSG.mdef.getGlobalVar("MAXWSOPEN") + " ca cùng lúc! Cần đóng các ca trước!"
                    End If
                    RS.Close()
                    ' Runs only if the open-shift limit passed. The staff member submitted in WMan
                    ' may not appear on another shift that still has WStatus=0. The value is
                    ' quoted with doubled apostrophes.
                    If validate = "" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Wshift.I From Wshift Inner Join Staff On Wshift.Wman=Staff.I Where WStatus=0 And Staff.I='" & Replace(frmitem("WMan"), "'", "''") & "'"))
                        If Not RS.EOF Then
                            validate = "Không được thêm ca cho cùng 1 trưởng ca! Cần đóng các ca trước!"
                        End If
                        RS.Close()
                    End If
                    ' The opening date must fall on the same calendar day as the session's
                    ' BACKDATE or, when that is empty, as AyDate. DateDiff with d compares whole
                    ' days, so any time on that day passes. This check and the ones after it
                    ' overwrite any earlier message.
                    If HttpContext.Current.Session("BACKDATE") <> "" Then BackDate = HttpContext.Current.Session("BACKDATE") Else BackDate = JALBEZA.localsetting.AyDate()
                    If DateDiff("d", BOSG.mdef.ConvDate(BackDate), BOSG.mdef.ConvDate(frmitem("WDate"))) <> 0 Then validate = "Ngày mở ca phải là ngày hiện tại hoặc ngày 'Back Date' (nếu có phân quyền)"
                    ' A close date, when given, must be at least one minute after the open date.
                    ' DateDiff with n counts whole minutes, and a result of zero or less is
                    ' refused.
                    If frmitem("CloseDate") <> "" Then
                        If DateDiff("n", BOSG.mdef.ConvDate(frmitem("WDate")), BOSG.mdef.ConvDate(frmitem("CloseDate"))) <= 0 Then validate = "Ngày giờ đóng ca phải lớn hơn ngày giờ mở ca"
                    End If
                    ' Shifts with CA=0 are compared only with other CA=0 shifts, all within the
                    ' session's POS. Three queries follow: the new open time lies inside another
                    ' shift, the new close time lies inside one, or the new span covers one
                    ' entirely. With an existing shift from 8 to 12, a new 10 to 14 fails the
                    ' first query, 6 to 9 fails the second, and 6 to 13 fails only the third.
                    If frmitem("CA") = "0" Then
                        'Kiểm tra các ca cùng ngày
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA=0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS")))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ mở ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA=0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS")))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA=0 And WDate>=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & ">=CloseDate And POS=" & HttpContext.Current.Session("U_POS")))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được bao cả khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                    Else    'case ca>0
                        ' The same three overlap queries, applied only among shifts with CA
                        ' greater than 0.
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA>0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS")))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ mở ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA>0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS")))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA>0 And WDate>=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & ">=CloseDate And POS=" & HttpContext.Current.Session("U_POS")))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được bao cả khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                    End If

                Else
                    ' Edits skip the open-shift limit, the WMan check and the BACKDATE day check.
                    ' They keep the minute check and rerun the same overlap queries with
                    ' I<>oldEditID, so the shift never collides with its own stored row.
                    If frmitem("CloseDate") <> "" Then
                        If DateDiff("n", BOSG.mdef.ConvDate(frmitem("WDate")), BOSG.mdef.ConvDate(frmitem("CloseDate"))) <= 0 Then validate = "Ngày giờ đóng ca phải lớn hơn ngày giờ mở ca"
                    End If
                    If frmitem("CA") = "0" Then
                        'Kiểm tra các ca cùng ngày
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA=0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS") & " And I<>" & oldEditID))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ mở ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA=0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS") & " And I<>" & oldEditID))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA=0 And WDate>=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & ">=CloseDate And POS=" & HttpContext.Current.Session("U_POS") & " And I<>" & oldEditID))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được bao cả khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                    Else    'case ca>0
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA>0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS") & " And I<>" & oldEditID))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ mở ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA>0 And WDate<=" & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & "<=CloseDate And POS=" & HttpContext.Current.Session("U_POS") & " And I<>" & oldEditID))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được nằm trong khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select Count(I) From WShift Where CA>0 And WDate>=" & JALBEZA.localsetting.DateTimeParse(frmitem("WDate")) & " And " & JALBEZA.localsetting.DateTimeParse(frmitem("CloseDate")) & ">=CloseDate And POS=" & HttpContext.Current.Session("U_POS") & " And I<>" & oldEditID))
                        If BOSG.mdef.CDblNull(RS.Fields(0).Value) > 0 Then
                            validate = "Ngày giờ đóng ca không được bao cả khung ngày giờ mở đóng ca của ca khác!"
                        End If
                        RS.Close()
                    End If

                End If
            Case "WSHIFTSTATUS"
                ' A status change on WSHIFTSTATUS requires isUserRole to accept role A.
                If Not BOSG.mdef.isUserRole("A") Then validate = "No Permissions to do status change!"
            Case "MD.USERPROFILE"
                ' Checked only when the profile is marked isDefault=1: no other default profile
                ' may exist for the same user U. In isCopy mode the record's own stored row is
                ' excluded, so re-saving an existing default passes.
                If CStr(frmitem("isDefault")) = "1" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From MD.UserProfile Where U='" & Replace(frmitem("U"), "'", "''") & "' And IsDefault='1'" & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                    If Not RS.EOF Then validate = ("Default Profile can be set with only one profile item")
                    RS.Close()
                End If
            Case "MD.CUSTOMER", "CUSTOMER"
                ' An empty TaxCode is allowed; a non-empty one must satisfy CheckTaxcode. The
                ' message carries the key TAXCODE_NOT_VALID before the ^ separator. The lookups
                ' after this run regardless and may replace the message.
                TaxCode = frmitem("TaxCode")
                If Not String.IsNullOrEmpty(TaxCode) AndAlso Not (utils1.CheckTaxcode(TaxCode)) Then
                    validate = "TAXCODE_NOT_VALID^Mã số thuế sai hoặc không đúng định dạng! Định dạng đúng bao gồm 10 hoặc 14 ký tự hoặc để trống;"
                End If
                ' ShortN must be unique within dbtab itself, with the record's own row excluded in
                ' isCopy mode.
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " + dbtab + " Where ShortN='" & Replace(frmitem("ShortN"), "'", "''") & "'" & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                If Not RS.EOF Then
                    validate = "Tên tắt " & frmitem("ShortN") & " đã tồn tại."
                End If
                RS.Close()
                ' For the local CUSTOMER table, the customer code must also be unused in
                ' MD.Customer, compared in upper case. This lookup has no isCopy exclusion.
                If UCase(dbtab) = "CUSTOMER" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select C From MD.Customer Where Upper(C)='" & UCase(frmitem("C")) & "'"))
                    If Not RS.EOF Then
                        validate = "Mã khách " + frmitem("C") + " đã được sử dụng tại danh mục toàn ngành!"
                    End If
                    RS.Close()
                End If
                ' For MD.CUSTOMER, the tax code must be unique in that table, compared in upper
                ' case, with the record's own row excluded in isCopy mode.
                If UCase(dbtab) = "MD.CUSTOMER" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select TaxCode From MD.CUSTOMER Where Upper(TaxCode)='" & UCase(frmitem("TaxCode")) & "'" & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                    If Not RS.EOF Then
                        validate = "Khách hàng có mã số thuế: " & frmitem("TaxCode") & " đã tồn tại. Vui lòng nhập lại mã số thuế!"
                    End If
                    RS.Close()
                End If
            Case "CUSTOMERCONTACT"
                Dim position As String = frmitem("Position")
                ' The contact's Position field is passed to the same CheckTaxcode rule. When it is
                ' non-empty and rejected, it yields the same TAXCODE_NOT_VALID message.
                If Not String.IsNullOrEmpty(position) AndAlso Not utils1.CheckTaxcode(position) Then
                    validate = "TAXCODE_NOT_VALID^Mã số thuế sai hoặc không đúng định dạng! Định dạng đúng bao gồm 10 hoặc 14 ký tự hoặc để trống;"
                End If
            Case "TAXCODES", "MD.TAXCODES"
                TaxCode = frmitem("MST")
                ' Unlike the customer branch, MST is passed to regexMST even when it is empty.
                If Not utils1.regexMST(TaxCode) Then
                    validate = "TAXCODE_NOT_VALID^Mã số thuế không đúng định dạng;"
                End If
            Case "CC"
                ' The range test runs only when both dates are given. Equal dates pass; only a
                ' DateTo strictly before DateFrom is refused.
                If frmitem("DateFrom") <> "" And frmitem("DateTo") <> "" Then
                    If JALBEZA.localsetting.DateParse(frmitem("DateTo")) < JALBEZA.localsetting.DateParse(frmitem("DateFrom")) Then
                        validate = "Ngày hiệu lực > ngày hết hiệu lực"
                    End If
                End If
            Case "SERINUMBER"
                ' For an edit, the POS stored on the SERINUMBER row must match the submitted one:
                ' grid cell 5 of the row in tabular mode, or the POS form field otherwise. New
                ' records are not checked.
                If oldEditID <> "" Then
                    RS.Open("Select POS From SERINUMBER Where I=" & oldEditID)
                    If lineNumber > -1 Then
                        If RS.Fields(0).Value <> cellitem(lineNumber, 5) Then validate = "Không được đổi điểm bán cho cấu hình sê-ri đã tồn tại!"
                    Else
                        If RS.Fields(0).Value <> frmitem("POS") Then validate = "Không được đổi điểm bán cho cấu hình sê-ri đã tồn tại!"
                    End If
                    RS.Close()
                End If
            Case "CUST2POS"
                Dim dateF As Long
                Dim dateT As Long
                Dim POS As String
                Dim CRole As String
                ' In grid mode, the period comes from cells 4 and 5, the role from cell 2 and the
                ' risk category from cell 8. POS is read by the cellitem overload that also
                ' receives RS and the name POS. In form mode the same values come from the named
                ' form fields.
                If lineNumber > -1 Then
                    dateF = JALBEZA.localsetting.DateParse(cellitem(lineNumber, 4))
                    dateT = JALBEZA.localsetting.DateParse(cellitem(lineNumber, 5))
                    POS = cellitem(RS, "POS", lineNumber, 1)
                    CRole = cellitem(lineNumber, 2)
                    FKVal = cellitem(lineNumber, 8)
                Else
                    dateF = JALBEZA.localsetting.DateParse(frmitem("dateFrom"))
                    dateT = JALBEZA.localsetting.DateParse(frmitem("dateTo"))
                    POS = frmitem(RS, "POS", "POS")
                    CRole = frmitem("Role")
                    FKVal = frmitem("RiskCategory")
                End If
                If dateT < dateF Then
                    validate = "Đến ngày < Từ ngày"
                Else
                    ' Two ranges overlap when the new start lies inside an existing range, the new
                    ' end lies inside one, or an existing start lies inside the new range. With an
                    ' existing 10 to 20, a new 5 to 12 matches the second term, 5 to 25 matches
                    ' the third, and 21 to 30 matches none. The search is scoped to the customer
                    ' taken from FKVal0 in backqrystr, plus POS, Role and RiskCategory.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " + dbtab + " Where CUST='" & Replace(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "FKVal0"), "'", "''") & "' And POS='" & Replace(POS, "'", "''") & "' And Role='" & Replace(CRole, "'", "''") & "' And RiskCategory='" & Replace(FKVal, "'", "''") & "' And (" & dateF & ">=dateFrom And " & dateF & "<=dateTo" & " Or " & dateT & ">=dateFrom And " & dateT & "<=dateTo" & " Or dateFrom>=" & dateF & " And dateFrom<=" & dateT & ")" & IIf(isCopy, " And I<>" & oldEditID, "")))
                    If Not RS.EOF Then
                        validate = "Ngày tháng chồng nhau!"
                    End If
                    RS.Close()
                End If
            Case "STAFF2POS"
                Dim dateF As Long
                Dim dateT As Long
                dateF = JALBEZA.localsetting.DateParse(frmitem("dateFrom"))
                dateT = JALBEZA.localsetting.DateParse(frmitem("dateTo"))
                If dateT < dateF Then
                    validate = "Đến ngày < Từ ngày"
                Else
                    ' In isCopy mode, the three-term overlap test runs for the parent FK taken
                    ' from FKVal0, excluding the record itself. Otherwise a new assignment must
                    ' start after every existing one: with an existing dateFrom of 10, a new dateF
                    ' of 10 or less is refused even when the ranges do not overlap.
                    If isCopy Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & dbtab & " Where FK=" & BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "FKVal0") & " And (" & dateF & ">=dateFrom And " & dateF & "<=dateTo Or " & dateT & ">=dateFrom And " & dateT & "<=dateTo Or dateFrom>=" & dateF & " And dateFrom<=" & dateT & ") And I<>" & oldEditID))
                        If Not RS.EOF Then
                            validate = "Ngày tháng chồng nhau!"
                        End If
                    Else
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & dbtab & " Where FK=" & BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "FKVal0") & " And dateFrom>=" & dateF))
                        If Not RS.EOF Then
                            validate = "'Từ ngày' (ngày hiệu lực) nhỏ hơn đợt giao trước!"
                        End If
                    End If
                    RS.Close()
                End If
            Case "CENBAREM"
                Dim dateF As Long
                Dim dateT As Long
                Dim ProdCode As String
                ' Each CENBAREM tab stores its date pair in different grid fields. CENBAREM8 reads
                ' the fields named cell plus the row plus 9, and cell plus the row plus _10.
                ' CENBAREM81 uses 4 and 5, and CENBAREM25 uses 5 and 6. Any other tab leaves both
                ' dates at 0, and none of the date checks below fire for it.
                If BOSG.mdef.getPageStr("tabindex") = "CENBAREM8" Then
                    dateF = JALBEZA.localsetting.DateParse(frmitem("cell" & lineNumber & "9"))
                    dateT = JALBEZA.localsetting.DateParse(frmitem("cell" & lineNumber & "_10"))
                ElseIf BOSG.mdef.getPageStr("tabindex") = "CENBAREM81" Then
                    dateF = JALBEZA.localsetting.DateParse(frmitem("cell" & lineNumber & "4"))
                    dateT = JALBEZA.localsetting.DateParse(frmitem("cell" & lineNumber & "5"))
                ElseIf BOSG.mdef.getPageStr("tabindex") = "CENBAREM25" Then
                    dateF = JALBEZA.localsetting.DateParse(frmitem("cell" & lineNumber & "5"))
                    dateT = JALBEZA.localsetting.DateParse(frmitem("cell" & lineNumber & "6"))
                End If
                ' The code in grid field 1 is reduced with ExtractCodePart. For CENBAREM8 and
                ' CENBAREM81 it is matched against POS.C through byPOS. For CENBAREM25 it is
                ' matched against CC.C through GRP2, and those rows are further limited to the
                ' session's POS.
                ProdCode = frmitem("cell" & lineNumber & "1")
                ProdCode = BOSG.mdef.ExtractCodePart(ProdCode)
                '########################################
                '#### Check days overlap & monthdate
                If dateT < dateF Then
                    validate = "Đến ngày < Từ ngày"
                ElseIf isCopy Then
                    If BOSG.mdef.getPageStr("tabindex") = "CENBAREM8" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select CB.I From " & dbtab & " CB Inner Join (Select I From POS Where C='" & ProdCode & "') POS On CB.byPOS=POS.I Where Series=8 And (" & dateF & ">=NUMBERFROM And " & dateF & "<=NUMBERTO" & " Or " & dateT & ">=NUMBERFROM And " & dateT & "<=NUMBERTO" & " Or NUMBERFROM>=" & dateF & " And NUMBERFROM<=" & dateT & ") And CB.I<>" & oldEditID))
                        If Not RS.EOF Then
                            validate = "Ngày tháng chồng nhau!"
                        End If
                        RS.Close()
                    ElseIf BOSG.mdef.getPageStr("tabindex") = "CENBAREM81" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select CB.I From " & dbtab & " CB Inner Join (Select I From POS Where C='" & ProdCode & "') POS On CB.byPOS=POS.I Where Series=81 And (" & dateF & ">=FACTOR3 And " & dateF & "<=FACTOR4" & " Or " & dateT & ">=FACTOR3 And " & dateT & "<=FACTOR4" & " Or FACTOR3>=" & dateF & " And FACTOR3<=" & dateT & ") And CB.I<>" & oldEditID))
                        If Not RS.EOF Then
                            validate = "Ngày tháng chồng nhau!"
                        End If
                        RS.Close()
                    ElseIf BOSG.mdef.getPageStr("tabindex") = "CENBAREM25" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select CB.I From " & dbtab & " CB Inner Join (Select I From CC Where C='" & ProdCode & "') CC On CB.GRP2=CC.I" & " Where Series=25 And byPOS=" & HttpContext.Current.Session("U_POS") & " And (" & dateF & ">=NUMBERFROM And " & dateF & "<=NUMBERTO" & " Or " & dateT & ">=NUMBERFROM And " & dateT & "<=NUMBERTO" & " Or NUMBERFROM>=" & dateF & " And NUMBERFROM<=" & dateT & ")" & " And CB.I<>" & oldEditID))
                        If Not RS.EOF Then
                            validate = "Ngày tháng chồng nhau!"
                        End If
                        RS.Close()
                    End If
                Else
                    ' For a new row the rule is stricter than overlap. Any existing row of the
                    ' series whose start or end is on or after the new dateF causes a refusal, so
                    ' a new period must begin after every existing one has ended.
                    If BOSG.mdef.getPageStr("tabindex") = "CENBAREM8" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select CB.I From " & dbtab & " CB Inner Join (Select I From POS Where C='" & ProdCode & "') POS On CB.byPOS=POS.I Where Series=8 And (NUMBERFROM>=" & dateF & " Or NUMBERTO>=" & dateF & ")"))
                        If Not RS.EOF Then
                            validate = "'Từ ngày' (ngày hiệu lực) nhỏ hơn đợt giao trước hoặc chồng nhau!"
                        End If
                        RS.Close()
                    ElseIf BOSG.mdef.getPageStr("tabindex") = "CENBAREM81" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select CB.I From " & dbtab & " CB Inner Join (Select I From POS Where C='" & ProdCode & "') POS On CB.byPOS=POS.I Where Series=81 And (FACTOR3>=" & dateF & " Or FACTOR4>=" & dateF & ")"))
                        If Not RS.EOF Then
                            validate = "'Từ ngày' (ngày hiệu lực) nhỏ hơn đợt giao trước hoặc chồng nhau!"
                        End If
                        RS.Close()
                    ElseIf BOSG.mdef.getPageStr("tabindex") = "CENBAREM25" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select CB.I From " & dbtab & " CB Inner Join (Select I From CC Where C='" & ProdCode & "') CC On CB.GRP2=CC.I" & " Where Series=25 And byPOS=" & HttpContext.Current.Session("U_POS") & " And (NUMBERFROM>=" & dateF & " Or NUMBERTO>=" & dateF & ")"))
                        If Not RS.EOF Then
                            validate = "'Từ ngày' (ngày hiệu lực) nhỏ hơn đợt giao trước hoặc chồng nhau!"
                        End If
                        RS.Close()
                    End If
                End If
                'Validate the start date 1 & the end date must be the end of the month - applies to CENBAREM8/81/25
                If BOSG.mdef.getPageStr("tabindex") = "CENBAREM8" Or BOSG.mdef.getPageStr("tabindex") = "CENBAREM81" Or BOSG.mdef.getPageStr("tabindex") = "CENBAREM25" Then
                    If Int((dateF Mod (86400 * 32)) / 86400) <> 1 Then validate = "Từ ngày không phải là ngày đầu tháng!"
                    ' The end value's day, computed the same way, must equal the result of
                    ' monthdays. Its first argument is Int of the remainder modulo 86400*416
                    ' divided by 86400*32; its second is Int of the value divided by 86400*416,
                    ' plus 1976. For 86400*94 the day is 30 and the arguments are 2 and 1976, so
                    ' it passes only if monthdays returns 30 for them.
                    If Int((dateT Mod (86400 * 32)) / 86400) <> JALBEZA.localsetting.monthdays(Int((dateT Mod (86400 * 416)) / (86400 * 32)), Int(dateT / (86400 * 416)) + 1976) Then validate = "Đến ngày không phải là ngày cuối tháng!"
                End If
                '#### End check overlap & month date
                '########################################
            Case "PPARAMS"
                Dim dateF As Long
                Dim dateT As Long
                Dim PCode As String, SP As String, WH As String
                Dim psql As String
                FKVal = ""
                ' The tab comes from the tabindex parameter of backqrystr. PPARAMS2 reads its
                ' dates from cells 6 and 7, WH from cell 3 and T from cell 4, and adds a WH filter
                ' from cell 2. PPARAMS9 reads cells 5 and 6 with DateTimeParse, keeping the time
                ' of day. Other tabs except PPARAMS9_1 read cells 5 and 6 with DateParse. PCode
                ' and WH come from the cellitem overloads that receive RS along with MD.P or v_WH.
                If lineNumber > -1 Then
                    If UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) = "PPARAMS2" Then
                        dateF = JALBEZA.localsetting.DateParse(cellitem(lineNumber, 6))
                        dateT = JALBEZA.localsetting.DateParse(cellitem(lineNumber, 7))
                        PCode = cellitem(RS, "MD.P", lineNumber, 1)
                        WH = cellitem(RS, "v_WH", lineNumber, 3)
                        SP = cellitem(lineNumber, 4)
                        FKVal = " And WH=" & cellitem(lineNumber, 2)
                    ElseIf UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) = "PPARAMS9" Then  'without multi POS/SaleGrp
                        dateF = JALBEZA.localsetting.DateTimeParse(cellitem(lineNumber, 5))
                        dateT = JALBEZA.localsetting.DateTimeParse(cellitem(lineNumber, 6))
                        PCode = cellitem(RS, "MD.P", lineNumber, 1)
                        WH = cellitem(RS, "v_WH", lineNumber, 2)
                        SP = cellitem(lineNumber, 3)
                    ElseIf UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) <> "PPARAMS9_1" Then
                        dateF = JALBEZA.localsetting.DateParse(cellitem(lineNumber, 5))
                        dateT = JALBEZA.localsetting.DateParse(cellitem(lineNumber, 6))
                        PCode = cellitem(RS, "MD.P", lineNumber, 1)
                        WH = cellitem(RS, "v_WH", lineNumber, 2)
                        SP = cellitem(lineNumber, 3)
                    End If
                Else
                    If UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) = "PPARAMS9" Then
                        dateF = JALBEZA.localsetting.DateTimeParse(frmitem("dateFrom"))
                        dateT = JALBEZA.localsetting.DateTimeParse(frmitem("dateTo"))
                    ElseIf UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) <> "PPARAMS9_1" Then
                        dateF = JALBEZA.localsetting.DateParse(frmitem("dateFrom"))
                        dateT = JALBEZA.localsetting.DateParse(frmitem("dateTo"))
                    End If
                    ' PPARAMS9_1 is left out of every step: no values are read and the overlap
                    ' query is skipped, so that tab passes this branch without a check.
                    If UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) <> "PPARAMS9_1" Then
                        PCode = frmitem(RS, "MD.P", "P")
                        WH = frmitem(RS, "v_WH", "W")
                        SP = frmitem("T")
                    End If
                    If UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) = "PPARAMS2" Then
                        FKVal = " And WH=" & frmitem("WH")
                    End If
                End If
                If UCase(BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "tabindex")) <> "PPARAMS9_1" Then
                    If dateT < dateF Then
                        validate = "Đến ngày < Từ ngày"
                    Else
                        ' The new row is refused when an existing row shares its P, W and T (and
                        ' WH for PPARAMS2) and that row's dateFrom to dateTo range meets the new
                        ' range under the three-term test. In isCopy mode the row itself is
                        ' excluded.
                        psql = "Select I From " & dbtab & " Where P=" & PCode & " And W=" & WH & " And T=" & SP & FKVal & " And (" &
                            dateF & ">=dateFrom And " & dateF & "<=dateTo" &
                            " Or " & dateT & ">=dateFrom And " & dateT & "<=dateTo" &
                            " Or dateFrom>=" & dateF & " And dateFrom<=" & dateT &
                            ")" & IIf(isCopy, " And I<>" & oldEditID, "")
                        RS.Open(JALBEZA.localsetting.QryCheckRW(psql))
                        If Not RS.EOF Then validate = "Ngày tháng chồng nhau!"
                        RS.Close()
                    End If
                End If
            Case "PPARAMSRANGE"
                Dim rangeL As Long
                Dim rangeH As Long
                ' The range bounds have their number separators removed by RemNumSepr and are
                ' converted with CDbl. They are then stored in Long variables, so fractional input
                ' is rounded to a whole number by the implicit conversion.
                If lineNumber > -1 Then
                    rangeL = CDbl(BOSG.mdef.RemNumSepr(cellitem(lineNumber, 1)))
                    rangeH = CDbl(BOSG.mdef.RemNumSepr(cellitem(lineNumber, 2)))
                Else
                    rangeL = CDbl(BOSG.mdef.RemNumSepr(frmitem("RangeL")))
                    rangeH = CDbl(BOSG.mdef.RemNumSepr(frmitem("RangeH")))
                End If
                If rangeH < rangeL Then
                    validate = "Từ sản lượng > Đến sản lượng"
                Else
                    ' Volume ranges under the same parent FK from FKVal0 may not overlap under the
                    ' three-term test. With an existing 100 to 200, a new 150 to 300 or 50 to 100
                    ' is refused, while 201 to 300 passes.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & dbtab & " Where FK=" & BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "FKVal0") & " And (" &
                        rangeL & ">=RangeL And " & rangeL & "<=RangeH" &
                        " Or " & rangeH & ">=RangeL And " & rangeH & "<=RangeH" &
                        " Or RangeL>=" & rangeL & " And RangeL<=" & rangeH &
                        ")" & IIf(isCopy, " And I<>" & oldEditID, "")))
                    If Not RS.EOF Then
                        validate = "Barem số chồng trùng nhau!"
                    End If
                    RS.Close()
                End If
            Case "P"
                ' A product code may not already exist in MD.P, compared in upper case. No
                ' exclusion is made for edits.
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select C From MD.P Where Upper(C)='" & UCase(frmitem("C")) & "'"))
                If Not RS.EOF Then
                    validate = "Mã hàng hóa " + frmitem("C") + " đã được sử dụng tại dm hàng hóa toàn ngành!"
                End If
                RS.Close()
            Case "CENSHEET"
                Dim LineID As String
                Dim MonthPay As String
                Dim ProdCode As String
                Dim sql As String
                ' Applies only in isCopy mode. If the row does not join to a CEN entry with
                ' CenType 1 or 4, AssignClass 2 and CenSal 1, a row whose SStatus is set is
                ' refused; the message shows lineNumber+1 as the row number. Rows that do join
                ' skip the SStatus test.
                If isCopy Then
                    RS.Open("Select I From CENSHEET Inner Join (Select CEN.I As I1 From CEN Inner Join MD.CUoM On CEN.UoM=CUoM.I Inner Join CC SubCC On CC=SubCC.I Where CenType in (1,4) And AssignClass=2 And CenSal=1) E1 On Cen=I1 Where I=" + oldEditID)
                    If RS.EOF Then
                        RS.Close()
                        RS.Open("Select I From Censheet Where SStatus Is Not Null And I=" + oldEditID)
                        If Not RS.EOF Then
                            validate = "Dòng số " + CStr(lineNumber + 1) + " đã được phê duyệt. Click 'Refesh'!"
                        End If
                        RS.Close()
                    Else
                        RS.Close()
                    End If
                    ' On the $CENSHEET3KV1 tab, fixed grid rows map to fixed Ref1 codes: 0 to 504,
                    ' 1 to 5041, 3 to 505, 4 to 5051, 5 to 508, 6 to 5081, 7 to 514, 9 to 521, 11
                    ' to 522, 13 to 523 and 15 to 524; other rows are not checked. Each block sums
                    ' TS.Qty for the session's POS, with Y taken from cell 1 with spaces removed
                    ' and M from cell 0. Any positive sum returns a warning that names the code.
                    Select Case UCase(BOSG.mdef.getPageStr("tabindex"))
                        Case "$CENSHEET3KV1"
                            If lineNumber = 0 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "504"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 504!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 1 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "5041"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 5041!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 3 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "505"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 505!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 4 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "5051"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 5051!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 5 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "508"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 508!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 6 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "5081"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 5081!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 7 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "514"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 514!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 9 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "521"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 521!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 11 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "522"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 522!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 13 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "523"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 523!"
                                    End If
                                End If
                                RS.Close()
                            End If
                            If lineNumber = 15 Then
                                LineID = cellitem(lineNumber, 0)
                                MonthPay = Replace(cellitem(lineNumber, 1), " ", "")
                                ProdCode = "524"
                                sql = "Select Coalesce(Sum(Qty),0) As Qty From TS Where POS=" & HttpContext.Current.Session("U_POS") & " And Y=" & MonthPay & " And M=" & LineID & " And Ref1=" & ProdCode
                                RS.Open(JALBEZA.localsetting.QryCheckRW(sql))
                                If Not RS.EOF Then
                                    If RS.Fields(0).Value > 0 Then
                                        validate = "Cảnh báo: Cần phải reset Chia lãi gộp Bảo hiểm trước khi thay đổi giá trị này: 524!"
                                    End If
                                End If
                                RS.Close()
                            End If
                    End Select
                End If
            Case "S212.S3CARD"
                ' An edit in isCopy mode is refused when the stored card has EXPIRES on or before
                ' the database date given by SQLgetDate and a CARDSTATUS below 1.
                If isCopy Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & dbtab & " Where EXPIRES<=" & JALBEZA.localsetting.SQLgetDate() & " And CARDSTATUS<1 And I=" & oldEditID))
                    If Not RS.EOF Then
                        validate = "Thẻ đã hết hạn sử dụng. Không được phép thay đổi thông tin!"
                    End If
                    RS.Close()
                End If
            Case "P"
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select C From MD.P Where Upper(C)='" & UCase(frmitem("C")) & "'"))
                If Not RS.EOF Then
                    validate = "Mã hàng hóa " + frmitem("C") + " đã được sử dụng tại dm hàng hóa toàn ngành!"
                End If
                RS.Close()
            Case "HQ.RECEIVER"
                ' PEOPLEID must be unique in HQ.RECEIVER, compared in upper case, excluding the
                ' row itself in isCopy mode. The next branch applies the same rule to N in
                ' HQ.UTRANS.
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select PEOPLEID From HQ.RECEIVER Where Upper(PEOPLEID)='" & UCase(frmitem("PEOPLEID")) & "'" & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                If Not RS.EOF Then
                    validate = "Người nhận hàng có Số CMT/CCCD: " & frmitem("PEOPLEID") & " đã tồn tại. Vui lòng nhập lại Số CMT/CCCD!"
                End If
                RS.Close()
            Case "HQ.UTRANS"
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select N From HQ.UTRANS Where Upper(N)='" & UCase(frmitem("N")) & "'" & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                If Not RS.EOF Then
                    validate = "PTVT có Biển số xe phương tiện: " & frmitem("N") & " đã tồn tại. Vui lòng nhập lại Biển số xe!"
                End If
                RS.Close()
            Case "HQ.USR2CC"
                ' Both checks need USR and CCSELL to be filled. A user may be tied to only one
                ' CCSELL, so any row for the same USR with a different CCSELL refuses the save.
                ' When CCRELEASE is also given, an exact duplicate of USR, CCSELL and CCRELEASE is
                ' refused as well.
                If frmitem("USR") <> "" And frmitem("CCSELL") <> "" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT USR,CCSELL FROM HQ.USR2CC Where USR='" & Replace(frmitem("USR"), "'", "''") & "' AND CCSELL !='" & Replace(frmitem("CCSELL"), "'", "''") & "' " & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                    If Not RS.EOF Then
                        validate = "1 User chỉ tương ứng với 1 đơn vị bán hàng. Vui lòng nhập lại!"
                    End If
                    RS.Close()
                    If frmitem("CCRELEASE") <> "" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT USR,CCSELL,CCRELEASE FROM HQ.USR2CC Where USR='" & Replace(frmitem("USR"), "'", "''") & "' AND CCSELL ='" & Replace(frmitem("CCSELL"), "'", "''") & "' AND CCRELEASE ='" & Replace(frmitem("CCRELEASE"), "'", "''") & "' " & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                        If Not RS.EOF Then
                            validate = "User, đơn vị bán hàng, đơn vị xuất hàng trùng với bản ghi đã có. Vui lòng nhập lại!"
                        End If
                        RS.Close()
                    End If
                End If
                ' Independently of the checks above, an existing row whose CCSELL already appears
                ' in HQ.CUS2CC may not be edited. validateDelete applies the same rule to
                ' deletion.
                If oldEditID <> "" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT T1.I FROM HQ.USR2CC T1 INNER JOIN HQ.CUS2CC T2 ON T1.CCSELL=T2.CCSELL WHERE T1.I = " + oldEditID))
                    If Not RS.EOF Then
                        validate = "Không cho phép xóa/sửa bản này do đã MAP khách với đơn vị bán hàng."
                    End If
                    RS.Close()
                End If
            Case "HQ.CUS2CC"
                ' The CCSELL and CUSID pair must be unique; this is checked only when both are
                ' filled.
                If frmitem("CCSELL") <> "" And frmitem("CUSID") <> "" Then
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT CCSELL,CUSID FROM HQ.CUS2CC Where CCSELL ='" & Replace(frmitem("CCSELL"), "'", "''") & "' AND CUSID ='" & Replace(frmitem("CUSID"), "'", "''") & "' " & IIf(isCopy, " And I<>'" & oldEditID & "'", "")))
                    If Not RS.EOF Then
                        validate = "Đơn vị bán hàng, khách hàng trùng với bản ghi đã có. Vui lòng nhập lại!"
                    End If
                    RS.Close()
                End If
            Case "INVMASTER"
                If frmitem("SERIGRP") <> "" Then
                    ' COUNT without Group By, combined with HAVING COUNT>0, returns a row only
                    ' when another INVMASTER row already uses the submitted SERIGRP and that group
                    ' has Type 0. So a Type 0 group can back only one INVMASTER row, while groups
                    ' of other types are not limited.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT COUNT(T1.SERIGRP) " &
                            "FROM INVMASTER T1 INNER JOIN EINVSERIGRP T2 " &
                            "On T1.SERIGRP = T2.I " &
                            "Where T2.Type = 0 " &
                            "And T1.SERIGRP = " + frmitem("SERIGRP") & IIf(isCopy, " And T1.I<>'" & oldEditID & "'", "") &
                            " HAVING COUNT(T1.SERIGRP)>0"))
                    If Not RS.EOF Then
                        validate = "Mỗi dải seri chỉ được gán cho một nhóm seri duy nhất."
                    End If
                    RS.Close()
                End If
            Case "EINVSERIGRP"
                If oldEditID <> "" Then
                    ' Setting an existing group's STATUS to 0 is refused while more than one
                    ' INVMASTER row points at it.
                    If frmitem("STATUS") = "0" Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT T1.I, COUNT(T2.I) FROM EINVSERIGRP T1 INNER JOIN INVMASTER T2 On T2.SERIGRP = T1.I" _
                              & " Where T1.I = " + oldEditID + " " _
                              & " GROUP BY T1.I HAVING COUNT(T2.I)>1"))
                        If Not RS.EOF Then
                            validate = "Nhóm seri chỉ được sử dụng một dải seri duy nhất. Vui lòng kiểm tra danh mục seri HDDT."
                        End If
                        RS.Close()
                    End If
                End If
            Case "MD.CUSTCONTRACT"
                ' Only edits in isCopy mode are checked. The period is read from the first credit
                ' row joined to the stored contract, not from the form, and a contract without
                ' credit rows skips the check. The code then lists other contracts with the same
                ' customer code and OrgID whose active credit rows (Status=1) overlap that period.
                If isCopy Then
                    Dim DateF As Long, DateT As Long, CustCode As String, CustOrg As String
                    CustCode = BOSG.mdef.ExtractCodePart(frmitem("Cust"))
                    CustOrg = frmitem("OrgID")
                    RS.Open("Select CCtract.Cust, CCtract.OrgID, CCredit.dateFrom, CCredit.dateTo From " & dbtab & " CCtract  Inner Join MD.CUSTCONTRACTCREDIT CCredit On CCtract.I= CCredit.FK  Where CCtract.I='" + oldEditID + "'")
                    If Not RS.EOF Then
                        DateF = CLng(RS.Fields("dateFrom").Value)
                        DateT = CLng(RS.Fields("dateTo").Value)
                        RS.Close()
                        RS.Open("Select ContractNo From MD.CUSTCONTRACTCREDIT CCredit Inner Join " & dbtab & " ConTract On CCredit.FK=ConTract.I " &
                        " Inner Join Md.Customer On Customer.I = ConTract.Cust" &
                        " Where OrgID='" & CustOrg & "'" &
                        " And CCredit.Status=1" &
                        " And Customer.C='" & CustCode & "'" &
                        " And (" & DateF & ">=CCredit.dateFrom And " & DateF & "<=CCredit.dateTo" &
                        " Or " & DateT & ">=CCredit.dateFrom And " & DateT & "<=CCredit.dateTo" &
                        " Or CCredit.dateFrom>=" & DateF & " And CCredit.dateFrom<=" & DateT & ")" & IIf(isCopy, " And ConTract.I<>" & oldEditID, ""))
                        If Not RS.EOF Then
                            ' Each contract number is appended after a header, separated by the
                            ' two characters backslash and n. VB string literals have no escape
                            ' sequences, so these stay literal in the returned text.
                            validate &= "Hiệu lực hạn mức của khách chồng thời gian với các hợp đồng sau: \n"
                            Do While Not RS.EOF
                                validate &= RS.Fields(0).Value & "\n"
                                RS.MoveNext
                            Loop
                        End If
                    End If
                    RS.Close()
                End If
            Case "MD.CUSTCONTRACTCREDIT"
                Dim DateF As Long, DateT As Long, Status As String
                Dim CustCode As String, CustOrg As String
                ' Grid mode is not supported and returns a message. In that case DateF and DateT
                ' stay 0 and Status stays empty, so the checks below add nothing.
                If lineNumber > -1 Then
                    validate = "Validation: Tabular edit mode is not supported!"
                    Status = ""
                Else
                    DateF = JALBEZA.localsetting.DateParse(frmitem("dateFrom"))
                    DateT = JALBEZA.localsetting.DateParse(frmitem("dateTo"))
                    Status = frmitem("Status")
                End If
                If DateT < DateF Then
                    validate = "Đến ngày < Từ ngày"
                ElseIf Status = "1" Then
                    ' The parent contract is looked up by FKVal0 from backqrystr and must exist,
                    ' because its Cust and OrgID fields are read without an EOF check. Active
                    ' credit rows of any contract with the same Cust and OrgID that overlap the
                    ' new period are then listed, excluding this row in isCopy mode.
                    RS.Open("Select Cust, OrgID From MD.CustContract Where I='" + BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "FKVal0") + "'")
                    CustCode = RS.Fields("Cust").Value
                    CustOrg = RS.Fields("OrgID").Value
                    RS.Close()
                    RS.Open("Select ContractNo From " & dbtab & " CCredit" &
                            " Inner Join MD.CustContract On FK=CustContract.I " &
                            " Where Cust='" & CustCode & "' And OrgID='" & CustOrg & "'" &
                            " And CCredit.Status=1" &
                            " And (" & DateF & ">=dateFrom And " & DateF & "<=dateTo" &
                            " Or " & DateT & ">=dateFrom And " & DateT & "<=dateTo" &
                            " Or dateFrom>=" & DateF & " And dateFrom<=" & DateT & ")" & IIf(isCopy, " And CCredit.I<>" & oldEditID, ""))
                    If Not RS.EOF Then
                        validate = "Hiệu lực hạn mức của khách chồng thời gian với các hợp đồng sau: \n"
                        Do While Not RS.EOF
                            validate &= RS.Fields(0).Value & "\n"
                            RS.MoveNext
                        Loop
                    End If
                    RS.Close()
                End If
            Case "CUSTCONTRACTCREDIT"
                Dim DateF As Long, DateT As Long, Status As String
                Dim CustCode As String
                If lineNumber > -1 Then
                    validate = "Validation: Tabular edit mode is not supported!"
                    Status = ""
                Else
                    DateF = JALBEZA.localsetting.DateParse(frmitem("dateFrom"))
                    DateT = JALBEZA.localsetting.DateParse(frmitem("dateTo"))
                    Status = frmitem("Status")
                End If
                If DateT < DateF Then
                    validate = "Đến ngày < Từ ngày"
                ElseIf Status = "1" Then
                    Dim FKVal0 As String = BOSG.mdef.ExtractQueryParam(frmitem("backqrystr"), "FKVal0"), POSSG As String = ""
                    RS.Open("Select Cust,POSSaleGrp From CustContract Where I='" & FKVal0 & "'")
                    POSSG = RS.Fields("POSSaleGrp").Value
                    CustCode = RS.Fields("Cust").Value
                    RS.Close()
                    RS.Open("Select Coalesce(ContractNo, Cast(I As varchar(32))) As CInfo, POS, dateFrom, dateTo From v_Cust2POS Where Cust='" + CustCode + "'" _
                            & " And (" & DateF & ">=dateFrom And " & DateF & "<=dateTo" _
                            & " Or " & DateT & ">=dateFrom And " & DateT & "<=dateTo" _
                            & " Or dateFrom>=" & DateF & " And dateFrom<=" & DateT & ")" & IIf(isCopy, " And CreditI<>" & oldEditID, ""))
                    If Not RS.EOF Then
                        '### validate *******************
                        Dim CInfo As String = "", POSL As String = "HD: [" & RS.Fields("CInfo").Value & "] (" &
                            JALBEZA.localsetting.DateStrVN(RS.Fields("dateFrom").Value) & " - " & JALBEZA.localsetting.DateStrVN(RS.Fields("dateTo").Value) & ")"
                        Do While Not RS.EOF
                            CInfo &= RS.Fields("POS").Value & ","
                            RS.MoveNext
                        Loop
                        RS.Close()
                        ' RemoveLastChar drops the trailing comma, so rows for POS 5 and 7 give
                        ' 5,7 for the In list. Only POS in the parent's sale group are reported,
                        ' one per line as code and name, and their listing replaces the message.
                        CInfo = BOSG.mdef.RemoveLastChar(CInfo)
                        RS.Open("Select POS.C, POS.N From POSSaleGrp2POS Inner Join POS On POS=POS.I Where FK='" & POSSG & "' And POS In (" & CInfo & ")")
                        If Not RS.EOF Then
                            validate = "Các CH dưới đây có nhiều hơn (01) hạn mức có hiệu lực cùng thời gian. (Xem hợp đồng " & POSL & ")\n"
                            Do While Not RS.EOF
                                validate &= RS.Fields(0).Value & " - " & BOSG.mdef.StrNull(RS.Fields(1).Value) & "\n"
                                RS.MoveNext
                            Loop
                        End If
                    End If
                    RS.Close()
                End If
            Case "MD.ALERTRULES"
                If oldEditID <> "" Then
                    ' Alert rules may be edited only where the APPLOCATION global is CENTER.
                    ' Company schemas are found as database users named S followed by each
                    ' MD.Company code, using the || string concatenation of the SQL dialect in
                    ' use.
                    If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                        Dim CountExec As Boolean, DBNames As New List(Of String), DBName As String
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select UserName as SchemaName From Sys.All_Users AU Inner Join MD.Company CC On AU.UserName = 'S' || CC.C"))
                        Do While Not RS.EOF
                            DBNames.Add(BOSG.mdef.StrNull(RS.Fields("SchemaName").Value))
                            RS.MoveNext()
                        Loop
                        RS.Close()
                        ' Each schema's AlertRules2CC table is searched for rows that use this
                        ' rule. CountExec stays False when the query throws; RS is then closed if
                        ' open and that schema is skipped. The loop stops at the first schema with
                        ' usage and names that schema in the message.
                        For Each DBName In DBNames
                            Try
                                CountExec = False
                                RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & DBName & ".AlertRules2CC Where FKey=" & oldEditID))
                                CountExec = True
                            Catch
                                If RS.State <> ADODB.ObjectStateEnum.adStateClosed Then RS.Close()
                            End Try
                            If CountExec Then
                                If Not RS.EOF Then
                                    validate = "Không cho phép sửa mã cảnh báo do đã phát sinh dữ liệu [Company: " & DBName & "]."
                                    RS.Close()
                                    Exit For
                                Else
                                    RS.Close()
                                End If
                            End If
                        Next
                    Else
                        validate = "Không cho phép sửa mã cảnh báo tại ZALTALIO Client!!"
                    End If
                End If
            Case "ALERTRULES2CC"
                If oldEditID <> "" Then
                    If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                        ' At CENTER, a configuration row may not be edited once AlertRules2Product
                        ' rows reference it through FKey. Elsewhere all edits are refused.
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From AlertRules2Product Where FKey=" & oldEditID))
                        If Not RS.EOF Then
                            validate = "Không cho phép sửa dữ liệu cấu hình cảnh báo do đã phát sinh dữ liệu."
                        End If
                        RS.Close()
                    Else
                        validate = "Không cho phép sửa dữ liệu cấu hình cảnh báo tại ZALTALIO Client!!"
                    End If
                End If
            Case "MD.CUSTSALEGRP"
                If oldEditID <> "" Then
                    If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                        ' At CENTER, a group may not be edited once MD.CustSaleGrp2CC rows point
                        ' at it. Elsewhere all edits are refused.
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From MD.CustSaleGrp2CC Where FK=" & oldEditID))
                        If Not RS.EOF Then
                            validate = "Không cho phép sửa dữ liệu nhóm địa lý do đã gán đến công ty."
                        End If
                        RS.Close()
                    Else
                        validate = "Không cho phép sửa dữ liệu nhóm địa lý tại ZALTALIO Client!!"
                    End If
                End If
            Case "MD.CUSTSALEGRP2CC"
                If oldEditID <> "" Then
                    If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                        ' A separate connection is opened through OpenDBUSR with AYUSR, so these
                        ' queries do not run on RS. The first query finds the code of the company
                        ' assigned by this row whose S-prefixed schema exists. An empty result
                        ' returns the not-found message.
                        Dim tmpCn As New ADODB.Connection, tmpRs As New ADODB.Recordset
                        BOSG.mdef.OpenDBUSR(tmpCn, "AYUSR")
                        tmpRs.ActiveConnection = tmpCn
                        Dim CompanyCode As String = ""
                        tmpRs.Open(JALBEZA.localsetting.QryCheckRW("Select CM.C As CompanyCode From MD.CustSaleGrp2CC CSG2CC Inner Join MD.Company CM On CM.I=CSG2CC.CC Inner Join Sys.All_Users AU On AU.UserName = 'S' || CM.C Where CSG2CC.I=" & oldEditID & ""))
                        If Not tmpRs.EOF Then CompanyCode = BOSG.mdef.StrNull(tmpRs.Fields("CompanyCode").Value)
                        tmpRs.Close()
                        If CompanyCode <> "" Then
                            ' Lists the distinct contracts of the group that already appear in
                            ' that company schema's MDSC2POSSaleGrp and POSSaleGrp tables. Any
                            ' result refuses the edit.
                            tmpRs.Open(JALBEZA.localsetting.QryCheckRW("Select Distinct CC.C || ' - ' || CC.N As HD, CM.C || ' - ' || CM.N As COM From MD.CustSaleGrp2CC CSG2CC Inner Join MD.Company CM On CM.I=CSG2CC.CC Inner Join MD.CustSaleGrp CSG On CSG2CC.FK=CSG.I " & _
                                       "Inner Join MD.CustContract CC On CC.CustSaleGrp=CSG.I Inner Join S" & CompanyCode & ".MDSC2POSSaleGrp MDS On MDS.FK=CC.I Inner Join S" & CompanyCode & ".POSSaleGrp PS On PS.I=MDS.POSSaleGrp " & _
                                       "Where CSG2CC.I=" & oldEditID & ""))
                            If Not tmpRs.EOF Then
                                Dim CountItem As Integer = 0, ListItem As String = ""
                                ' The message is built as a format template, with {0} for the
                                ' contract count and {1} for the list. String.Format fills both
                                ' after the loop: with two contracts, {0} becomes 2 and {1}
                                ' becomes two entries, each starting with backslash-n and a dash.
                                validate = "Không cho phép sửa dữ liệu tại dòng (" + BOSG.mdef.StrNull(tmpRs.Fields("COM").Value) + ") do đã gán nhóm cửa hàng tới {0} hợp đồng: {1}"
                                Do While Not tmpRs.EOF
                                    ListItem &= "\n  - " & BOSG.mdef.StrNull(tmpRs.Fields("HD").Value)
                                    CountItem += 1
                                    tmpRs.MoveNext()
                                Loop
                                validate = String.Format(validate, CountItem, ListItem)
                            End If
                            tmpRs.Close()
                        Else
                            validate = "Không tìm thấy công ty đang được gán cho nhóm địa lý!!!"
                        End If
                        ' On the normal path through this branch, the temporary recordset and
                        ' connection are closed if still open and then released.
                        If tmpRs.State <> ADODB.ObjectStateEnum.adStateClosed Then tmpRs.Close()
                        tmpRs = Nothing
                        If tmpCn.State <> ADODB.ObjectStateEnum.adStateClosed Then tmpCn.Close()
                        tmpCn = Nothing
                    Else
                        validate = "Không cho phép sửa dữ liệu gán công ty cho nhóm địa lý tại ZALTALIO Client!!"
                    End If
                End If
        End Select
    End Function
    ''' <summary>
    ''' Checks whether the comma-separated IDs in RecIDs may be deleted from dbtab and returns a
    ''' message, empty when deletion is allowed. Each ID first faces the sysS=100 guard, then the
    ''' table rules. Most loops stop at the first blocked ID, so the message usually reflects only
    ''' that ID. RS is used and closed as in validate.
    ''' </summary>
    Public Function validateDelete(ByRef RS As ADODB.Recordset,
    dbtab As String,
    RecIDs As String) As String
        Dim i As Integer
        validateDelete = ""

        Dim RecID() As String = Split(RecIDs, ",")
        Try
            ' If any listed record has sysS=100, the whole delete is refused. Errors during this
            ' loop are swallowed, and the table rules still run.
            For i = 0 To UBound(RecID, 1)
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select sysS From " & dbtab & " Where I=" & RecID(i) & " And sysS=100"))
                If Not RS.EOF Then
                    RS.Close()
                    Return "System-preserved record. No delete/update is permitted!"
                Else
                    RS.Close()
                End If
            Next
        Catch ex As System.Exception
        End Try

        Select Case UCase(dbtab)
            Case "BOS.AY"
                ' Non-sysadmins may delete BOS.AY rows only when each listed row has SysS=1. The
                ' first row with another value stops the loop with a refusal.
                If Not BOSG.mdef.issysadmin() Then
                    For i = 0 To UBound(RecID, 1)
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select SysS From BOS.AY Where SysS<>1 And I=" & RecID(i)))
                        If Not RS.EOF Then
                            validateDelete = "Không được phép sửa xóa tài khoản này"
                            RS.Close()
                            Exit For
                        End If
                        RS.Close()
                    Next
                End If
            Case "MD.USERS"
                ' ID 0, the built-in administrator, ends the whole function with a refusal. For
                ' other IDs, a session user whose U_ID is not 0 may not delete users with SysU=0.
                ' The loop continues after a hit, so a later ID never clears the message.
                For i = 0 To UBound(RecID, 1)
                    If RecID(i) = "0" Then 'Admin the only posted login name
                        validateDelete = "Built-in Administrator cannot be deleted!"
                        Exit Function
                    ElseIf HttpContext.Current.Session("U_ID") <> 0 Then
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From MD.Users Where SysU=0 And I=" & RecID(i)))
                        If Not RS.EOF Then
                            validateDelete = "Cannot Delete administrator-created users!"
                        End If
                        RS.Close()
                    End If
                Next
            Case "POS"
                For i = 0 To UBound(RecID, 1)
                    ' Any ID below 1000 is refused; CInt requires each ID to be numeric text.
                    If CInt(RecID(i)) < 1000 Then
                        validateDelete = "This is system built-in record. Cannot be deleted"
                    End If
                Next
            Case "WSHIFT"
                For i = 0 To UBound(RecID, 1)
                    ' A shift cannot be deleted while any row in the year table references it
                    ' through WShift. The year table is named T followed by the session's DBYEAR.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From T" & HttpContext.Current.Session("DBYEAR") & " Where WShift=" & RecID(i)))
                    If Not RS.EOF Then
                        validateDelete = "Không cho phép xóa ca đã phát sinh giao dịch"
                        RS.Close()
                        Exit For
                    End If
                    RS.Close()
                Next
            Case "P"
                For i = 0 To UBound(RecID, 1)
                    ' A product is blocked when the year table has rows with its WaterID whose
                    ' WaterClass starts with 511, 156 or 152, compared on the first three
                    ' characters through SQLLeft. The message names the first blocked ID.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From T" & HttpContext.Current.Session("DBYEAR") & " Where WaterID=" & RecID(i) & " And " & JALBEZA.databasesys.SQLLeft("WaterClass", 3) & " In ('511', '156', '152')"))
                    If Not RS.EOF Then
                        validateDelete = "Không cho phép xóa hàng hóa đã phát sinh giao dịch (RecID=" & RecID(i) & ")"
                        RS.Close()
                        Exit For
                    End If
                    RS.Close()
                Next
            Case "CUSTOMER", "VENDOR"
                For i = 0 To UBound(RecID, 1)
                    ' Customers and vendors follow the same pattern: rows with SrcID equal to the
                    ' ID and SrcClass starting with 131 or 331 block deletion.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From T" & HttpContext.Current.Session("DBYEAR") & " Where SrcID=" & RecID(i) & " And " & JALBEZA.databasesys.SQLLeft("SrcClass", 3) & " In ('131', '331')"))
                    If Not RS.EOF Then
                        validateDelete = "Không cho phép xóa đối tượng đã phát sinh giao dịch"
                        RS.Close()
                        Exit For
                    End If
                    RS.Close()
                Next
            Case "MD.CUSTOMER"
                For i = 0 To UBound(RecID, 1)
                    ' Blocks an MD.CUSTOMER ID that equals HQ.POS.POS for some POS assigned to an
                    ' MD.Users row. A query error for an ID is swallowed, and that ID is then
                    ' treated as deletable.
                    Try
                        RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT T1.I FROM MD.Users T1 INNER JOIN HQ.POS T2 ON T1.POS=T2.I WHERE T2.POS = " + RecID(i)))
                        If Not RS.EOF Then
                            validateDelete = "Không cho phép xóa khách hàng đã được gán user."
                            RS.Close()
                            Exit For
                        End If
                        RS.Close()
                    Catch ex As System.Exception
                    End Try
                Next
            Case "HQ.RECEIVER"
                For i = 0 To UBound(RecID, 1)
                    ' Receivers linked through POS2RECEIVER cannot be deleted, and the next branch
                    ' does the same for transport records linked through POS2UTRANS. The first
                    ' linked ID stops the loop.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT T1.I FROM HQ.RECEIVER T1 INNER JOIN POS2RECEIVER T2 ON T1.I=T2.RECEIVER WHERE T1.I = " + RecID(i)))
                    If Not RS.EOF Then
                        validateDelete = "Không cho phép xóa Người nhận hàng đã được gán khách hàng."
                        RS.Close()
                        Exit For
                    End If
                    RS.Close()
                Next
            Case "HQ.UTRANS"
                For i = 0 To UBound(RecID, 1)
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT T1.I FROM HQ.UTRANS T1 INNER JOIN POS2UTRANS T2 ON T1.I=T2.UTRANS WHERE T1.I = " + RecID(i)))
                    If Not RS.EOF Then
                        validateDelete = "Không cho phép xóa Phương tiện vận tải đã được gán khách hàng."
                        RS.Close()
                        Exit For
                    End If
                    RS.Close()
                Next
            Case "HQ.USR2CC"
                For i = 0 To UBound(RecID, 1)
                    ' This is the same CCSELL rule as the edit check in validate: a row whose
                    ' CCSELL is already mapped in HQ.CUS2CC cannot be deleted.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("SELECT T1.I FROM HQ.USR2CC T1 INNER JOIN HQ.CUS2CC T2 ON T1.CCSELL=T2.CCSELL WHERE T1.I = " + RecID(i)))
                    If Not RS.EOF Then
                        validateDelete = "Không cho phép xóa/sửa bản này do đã MAP khách với đơn vị bán hàng."
                        RS.Close()
                        Exit For
                    End If
                    RS.Close()
                Next
            Case "MD.USERPROFILE"
                For i = 0 To UBound(RecID, 1)
                    ' A profile with isDefault=1 cannot be deleted. The loop continues after a hit
                    ' and never resets the message.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & dbtab & " Where isDefault=1 And I=" & RecID(i)))
                    If Not RS.EOF Then
                        validateDelete = "Default Profile can not be deleted!"
                    End If
                    RS.Close()
                Next
            Case "CENSHEET"
                For i = 0 To UBound(RecID, 1)
                    ' Cost rows with a non-null SStatus cannot be deleted, and the message is kept
                    ' once set.
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From Censheet Where SStatus Is Not Null And I=" + RecID(i)))
                    If Not RS.EOF Then
                        validateDelete = "Không reload được chi phí đã được phê duyệt!"
                    End If
                    RS.Close()
                Next
            Case "WSHIFTSTAFF"
                Dim POSSTART As Long
                Dim POSEND As Long
                Dim WSDATE As Long
                ' An empty RecIDs returns at once with no objection. Only the first returned shift
                ' date is checked, even when the IDs belong to several shifts. The window test
                ' matches validate: both bounds must be positive, and the date must lie between
                ' POSSTART and POSEND plus 86399.
                If RecIDs = "" Then Exit Function
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select WDATE From WShift Where I In (Select FK From WShiftStaff Where I In (" & RecIDs & ")) And POS=" & HttpContext.Current.Session("U_POS")))
                If Not RS.EOF Then
                    WSDATE = RS.Fields(0).Value
                End If
                RS.Close()
                RS.Open(JALBEZA.localsetting.QryCheckRW("Select Sysparams.C, SysValue, POS.C From SysParams Inner Join POS On paramClass=POS.C Where Sysparams.C In ('PERPOSTFROM','PERPOSTTO') And SysValue is Not Null And POS.I In (" & HttpContext.Current.Session("U_POS") & ")"))
                Do While Not RS.EOF
                    If RS.Fields(0).Value = "PERPOSTFROM" Then
                        POSSTART = RS.Fields(1).Value
                    Else    'case perposto
                        POSEND = RS.Fields(1).Value
                    End If
                    RS.MoveNext()
                Loop
                RS.Close()
                If POSSTART > 0 And POSEND > 0 Then
                    If WSDATE >= POSSTART And WSDATE <= POSEND + 86399 Then
                        validateDelete = ""
                    Else
                        validateDelete = "Đã khóa kỳ kế toán, không cho xóa!"
                    End If
                End If
            Case "MD.ALERTRULES"
                ' At CENTER, every company schema is checked for every ID. The first hit closes RS
                ' and leaves the function at once, and schemas whose query throws are skipped.
                ' Elsewhere, alert rules cannot be deleted.
                If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                    Dim CountExec As Boolean, DBNames As New List(Of String), DBName As String
                    RS.Open(JALBEZA.localsetting.QryCheckRW("Select UserName as SchemaName From Sys.All_Users AU Inner Join MD.Company CC On AU.UserName = 'S' || CC.C"))
                    Do While Not RS.EOF
                        DBNames.Add(BOSG.mdef.StrNull(RS.Fields("SchemaName").Value))
                        RS.MoveNext()
                    Loop
                    RS.Close()
                    For Each DBName In DBNames
                        For i = 0 To UBound(RecID, 1)
                            Try
                                CountExec = False
                                RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From " & DBName & ".AlertRules2CC Where FKey=" & RecID(i)))
                                CountExec = True
                            Catch
                                If RS.State <> ADODB.ObjectStateEnum.adStateClosed Then RS.Close()
                            End Try
                            If CountExec Then
                                If Not RS.EOF Then
                                    validateDelete = "Không cho phép xoá mã cảnh báo do đã phát sinh dữ liệu [Company: " & DBName & "]."
                                    RS.Close()
                                    Exit Function
                                Else
                                    RS.Close()
                                End If
                            End If
                        Next
                    Next
                Else
                    validateDelete = "Không cho phép xoá mã cảnh báo tại ZALTALIO Client!!"
                End If
            Case "ALERTRULES2CC"
                ' At CENTER, a configuration row referenced by AlertRules2Product through FKey
                ' cannot be deleted, and the first hit stops the loop. Elsewhere deletion is
                ' refused.
                If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                    For i = 0 To UBound(RecID, 1)
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From AlertRules2Product Where FKey=" & RecID(i)))
                        If Not RS.EOF Then
                            validateDelete = "Không cho phép xoá dữ liệu cấu hình cảnh báo do đã phát sinh dữ liệu."
                            RS.Close()
                            Exit For
                        End If
                        RS.Close()
                    Next
                Else
                    validateDelete = "Không cho phép xoá dữ liệu cấu hình cảnh báo tại ZALTALIO Client!!"
                End If
            Case "MD.CUSTSALEGRP"
                ' At CENTER, a group still referenced by MD.CustSaleGrp2CC cannot be deleted.
                ' Elsewhere deletion is refused.
                If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                    For i = 0 To UBound(RecID, 1)
                        RS.Open(JALBEZA.localsetting.QryCheckRW("Select I From MD.CustSaleGrp2CC Where FK=" & RecID(i)))
                        If Not RS.EOF Then
                            validateDelete = "Không cho phép xoá dữ liệu nhóm địa lý do đã gán đến công ty."
                            RS.Close()
                            Exit For
                        End If
                        RS.Close()
                    Next
                Else
                    validateDelete = "Không cho phép xoá dữ liệu nhóm địa lý tại ZALTALIO Client!!"
                End If
            Case "MD.CUSTSALEGRP2CC"
                If BOSG.mdef.getGlobalVar("APPLOCATION") = "CENTER" Then
                    ' One temporary connection opened through OpenDBUSR with AYUSR serves all the
                    ' IDs. CompanyCode is reset for each ID and resolved from its S-prefixed
                    ' schema. The first ID with linked contracts returns the formatted list, built
                    ' as in validate, and stops the loop.
                    Dim tmpCn As New ADODB.Connection, tmpRs As New ADODB.Recordset
                    Dim CompanyCode As String
                    BOSG.mdef.OpenDBUSR(tmpCn, "AYUSR")
                    tmpRs.ActiveConnection = tmpCn
                    For i = 0 To UBound(RecID, 1)
                        CompanyCode = ""
                        tmpRs.Open(JALBEZA.localsetting.QryCheckRW("Select CM.C As CompanyCode From MD.CustSaleGrp2CC CSG2CC Inner Join MD.Company CM On CM.I=CSG2CC.CC Inner Join Sys.All_Users AU On AU.UserName = 'S' || CM.C Where CSG2CC.I=" & RecID(i) & ""))
                        If Not tmpRs.EOF Then CompanyCode = BOSG.mdef.StrNull(tmpRs.Fields("CompanyCode").Value)
                        tmpRs.Close()
                        If CompanyCode <> "" Then
                            tmpRs.Open(JALBEZA.localsetting.QryCheckRW("Select Distinct CC.C || ' - ' || CC.N As HD, CM.C || ' - ' || CM.N As COM From MD.CustSaleGrp2CC CSG2CC Inner Join MD.Company CM On CM.I=CSG2CC.CC Inner Join MD.CustSaleGrp CSG On CSG2CC.FK=CSG.I " & _
                                       "Inner Join MD.CustContract CC On CC.CustSaleGrp=CSG.I Inner Join S" & CompanyCode & ".MDSC2POSSaleGrp MDS On MDS.FK=CC.I Inner Join S" & CompanyCode & ".POSSaleGrp PS On PS.I=MDS.POSSaleGrp " & _
                                       "Where CSG2CC.I=" & RecID(i) & ""))
                            If Not tmpRs.EOF Then
                                Dim CountItem As Integer = 0, ListItem As String = ""
                                validateDelete = "Không cho phép xoá dữ liệu tại dòng (" + BOSG.mdef.StrNull(tmpRs.Fields("COM").Value) + ") do đã gán nhóm cửa hàng tới {0} hợp đồng: {1}"
                                Do While Not tmpRs.EOF
                                    ListItem &= "\n  - " & BOSG.mdef.StrNull(tmpRs.Fields("HD").Value)
                                    CountItem += 1
                                    tmpRs.MoveNext()
                                Loop
                                validateDelete = String.Format(validateDelete, CountItem, ListItem)
                                tmpRs.Close()
                                Exit For
                            End If
                            tmpRs.Close()
                        Else
                            ' A missing company only sets this message, and the loop goes on. The
                            ' message is kept unless a later ID hits the contract check, which
                            ' replaces it.
                            validateDelete = "Không tìm thấy công ty đang được gán cho nhóm địa lý!!!"
                        End If
                    Next
                    ' Cleanup runs after the loop and closes the recordset and the connection if
                    ' they are still open.
                    If tmpRs.State <> ADODB.ObjectStateEnum.adStateClosed Then tmpRs.Close()
                    tmpRs = Nothing
                    If tmpCn.State <> ADODB.ObjectStateEnum.adStateClosed Then tmpCn.Close()
                    tmpCn = Nothing
                Else
                    validateDelete = "Không cho phép xoá dữ liệu gán công ty cho nhóm địa lý tại ZALTALIO Client!!"
                End If
        End Select
    End Function
End Class

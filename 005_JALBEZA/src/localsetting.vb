''' <summary>
''' Shared helpers for a Vietnamese-language application: interface labels and codes, checks and
''' formatting for day-first dates, and a packed Long date-time encoding that the parse, format,
''' part and difference functions all share. A date-time is stored as (year − 1976)·Yfactor +
''' month·MFactor + day·DFactor + seconds of the day. The parse functions build that value, and the
''' Str, Part and DTDF functions take it apart with integer division and Mod. The error-message
''' helpers turn SQL exception text, or "code^prefix" strings, into display text by querying
''' MD.ErrMsgs through a recordset the caller supplies, which they open and then close. Query text
''' goes through QryCheckRW before it is opened.
''' </summary>
Public Module localsetting
    ''' <summary>
    ''' These patterns check only the shape of the text: a one- or two-digit day and month and a
    ''' four-digit year, with time fields of one or two digits and optional seconds. A value such as
    ''' 39/19/2020 matches and is rejected later by IsAyDate.
    ''' </summary>
    Private Const AyDateFormat As String = "^[0-3]?[0-9]/[0-1]?[0-9]/[0-9]{4}$"
    Private Const AyDateTimeFormat As String = "^[0-3]?[0-9]/[0-1]?[0-9]/[0-9]{4} [0-2]?[0-9]:[0-5]?[0-9](:[0-5]?[0-9])?$"
    Private Const AyTimeFormat As String = "^[0-2]?[0-9]:[0-5]?[0-9](:[0-5]?[0-9])?$"
    ''' <summary>
    ''' If this appears anywhere outside quoted literals, QryWriteCheck fails.
    ''' </summary>
    Private Const ANSI_SQL_COMMENT As String = "--"
    Public Const C_GLRefSize As Boolean = False
    Public Const C_GLSize As Boolean = False
    Public Const C_PageSize As Int16 = 100
    Public Const C_NumSepr As Char = " "c
    Public Const C_actbSepr As String = " - "
    Public Const c_debugMode As Int16 = 1
    Public Const c_Client_ID_Sepr As Long = 10000000
    Public Const c_MaxTabularCols As Int16 = 30
    Public Const c_MaxInputPerGrp As Int16 = 30
    Public Const c_MaxtableCols As Int16 = 150
    Public Const c_defaultInputLength As Int16 = 43

    Public Const C_TR_WSClose As String = "491" 'Kieu trang thai tam dung giu gia; rang buoc moi co the mua duoc
    Public Const C_TR_WSIN As String = "WS1"
    Public Const C_TR_WSOUT As String = "WS3"
    Public Const C_TR_IV1 As String = "IV1"
    ''' <summary>
    ''' A comma-delimited list of codes with a comma at both ends too, so every code is enclosed by
    ''' commas.
    ''' </summary>
    Public Const C_TrTypeHHoaQty As String = ",1001,1002,2003,G101,KS1,KS2,KS3,KS5,KS6,PO1,PO2,Q101,SO1,SO3,SR1,SR3,"
    Public Const lanAddBtn As String = " Thêm "
    Public Const lanSaveBtn As String = "Lưu"
    Public Const lanDelLabel As String = " Xóa "
    Public Const lanSearchLabel As String = "Tìm"
    Public Const lanChooseLabel As String = "Chọn"
    Public Const lanPageStr As String = "Trang"
    Public Const lanGotoPage As String = "Đến trang"

    Public Const lanNoPermissionStr As String = "<img src='../img/stop.gif'> No Permissions!"
    Public Const lanNoPermission As String = "No Permissions!"
    Public Const lanSaveDBTableEmptyDelete As String = "Chưa chọn bản ghi để xóa!"
    ''' <summary>
    ''' Maps DBNull to an empty string, so the lookups can test for missing text with one
    ''' comparison.
    ''' </summary>
    Private Function StrNull(ByVal s As Object) As String
        If Not IsDBNull(s) Then
            Return CType(s, String)
        Else
            Return ""
        End If
    End Function
    '===================================Date time Utilitites===============================================
    Public Function monthdays(ByVal m As Integer, ByVal y As Integer) As Integer
        'Tra ve so ngay trong thang
        Select Case m
            ' February gets 29 days whenever the year divides by 4. Every month number other than
            ' 2, 4, 6, 9 and 11, including out-of-range ones, falls to 31.
            Case 2
                If y Mod 4 = 0 Then
                    Return 29
                Else
                    Return 28
                End If
            Case 4, 6, 9, 11
                Return 30
            Case Else
                Return 31
        End Select
    End Function

#Region "Ayni date relevant function"

    ''' <summary>
    ''' Passes only when the month is 1–12 and the day runs from 1 to the month length from
    ''' monthdays. The year is not range-checked, and none of the ByRef arguments is assigned.
    ''' </summary>
    Public Function IsAyDate(ByRef y As Integer, ByRef m As Integer, ByRef d As Integer) As Boolean
        Dim ret As Boolean = False
        If m > 0 And m < 13 Then
            If d > 0 And d <= monthdays(m, y) Then
                ret = True
            End If
        End If
        Return ret
    End Function
    Public Function isAyDateExpr(ByRef d As String) As Boolean
        Dim ret As Boolean = False
        'Phan loai
        If d = "" Then
            Return False
        End If
        ' After the shape check, Split yields day, month and year in that order. For example,
        ' "31/4/2021" gives d=31 and m=4, which fails because April has 30 days.
        If System.Text.RegularExpressions.Regex.IsMatch(d, AyDateFormat) Then
            Dim ss() As String = Split(d, "/")
            ret = IsAyDate(CType(ss(2), Integer), CType(ss(1), Integer), CType(ss(0), Integer))
        End If
        Return ret
    End Function

    Public Function AyDateTime() As String
        Return String.Format("{0:d/M/yyyy HH:mm}", Now())
    End Function

    Public Function AyDate() As String
        Return String.Format("{0:d/M/yyyy}", Today)
    End Function
    Public Function AyDate(ByRef d As Date) As String
        Return String.Format("{0:d/M/yyyy}", d)
    End Function
    Public Function AyDateTime(ByRef d As Date) As String
        Return String.Format("{0:d/M/yyyy HH:mm}", d)
    End Function

    Public Function AyTime() As String
        Return String.Format("{0:HH:mm}", Now())
    End Function

    ''' <summary>
    ''' Formats the current time as d/M/yyyy HH:mm:ss and runs it through DateTimeParse, so the
    ''' result is the packed encoding.
    ''' </summary>
    Public Function SQLgetDate() As Long
        Return DateTimeParse(String.Format("{0:d/M/yyyy HH:mm:ss}", Now()))
    End Function

    ''' <summary>
    ''' Finds keyType without regard to case, then scans from four characters past its start until
    ''' it meets ')', '.', a space or a single quote. The returned name includes the prefix:
    ''' "...constraint 'UQ_Users_Name'." gives "UQ_Users_Name". If no stop character appears before
    ''' the last character, the result is empty.
    ''' </summary>
    Private Function getSQLExceptionKey(ByRef ExpStr As String, ByRef keyType As String) As String
        Dim a As Integer = InStr(1, ExpStr, keyType, CompareMethod.Text)
        If a > 0 Then
            Dim b As Integer = a + 4
            While (Mid(ExpStr, b, 1) <> ")" And Mid(ExpStr, b, 1) <> "." And Mid(ExpStr, b, 1) <> " " And Mid(ExpStr, b, 1) <> "'" And b < Len(ExpStr))
                b = b + 1
            End While
            If b < Len(ExpStr) Then
                Return Mid(ExpStr, a, b - a)
            Else
                Return ""
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' UQ_ keys are tried before FK_ keys. If neither is found, any mention of "privilege" or
    ''' "permission" maps to the fixed key "PRIVILEGE VIOLATION". RS must be closed on entry and
    ''' have a connection set, because it is opened with only a query string and closed again.
    ''' </summary>
    Public Function getSQLExceptionMsg(ByRef RS As ADODB.Recordset, ByRef ExpStr As String) As String
        Dim ExKey As String = getSQLExceptionKey(ExpStr, "UQ_")
        Dim rstr As String
        If ExKey = "" Then
            ExKey = getSQLExceptionKey(ExpStr, "FK_")
        End If
        If ExKey = "" Then
            'Check here special key value
            If InStr(1, ExpStr, "privilege", CompareMethod.Text) > 0 Then
                ExKey = "PRIVILEGE VIOLATION"
            Else
                If InStr(1, ExpStr, "permission", CompareMethod.Text) > 0 Then
                    ExKey = "PRIVILEGE VIOLATION"
                End If
            End If
        End If
        If ExKey <> "" Then
            rstr = "Lỗi trọn vẹn dữ liệu:: Key name = <b>" & ExKey & "</b>. (Chưa có diễn giải cho key name)"
            ' Get message from key name here
            RS.Open(QryCheckRW("Select N From MD.ErrMsgs where Upper(C)='" & Replace(UCase(ExKey), "'", "''") & "'"))
            If Not RS.EOF Then
                If StrNull(RS.Fields(0).Value) <> "" Then
                    rstr = "<b>" & RS.Fields(0).Value & "!</b>"
                End If
            End If
            RS.Close()
        Else
            ' When no key was found, the raw exception text is returned unchanged.
            rstr = ExpStr
        End If
        Return rstr
    End Function
#End Region
    '===================================End of Date relavant function==================================

    Public Function IsFixedWater(ByVal Trtype As String, ByVal TrElm As String) As Boolean
        ' Only C_TR_WSClose returns True. TrElm is not read.
        Select Case Trtype
            Case C_TR_WSClose
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function HetNapNev(s As Date) As String
        Dim mlist() As String = {"Chủ nhật", "Thứ 2", "Thứ 3", "Thứ 4", "Thứ 5", "Thứ 6", "Thứ 7"}
        ' DatePart Weekday, with its default Sunday start, returns 1 for Sunday, so subtracting 1
        ' indexes the array from Sunday.
        Return mlist(DatePart(DateInterval.Weekday, s) - 1)
    End Function
    Public Function getErrMsgDesc(ByRef RS As ADODB.Recordset, ByVal errCode As String) As String
        ' errCode must contain at least one '^'. The part before it is the code, matched exactly
        ' in MD.ErrMsgs, and the part after it is a prefix. "E01^Save" gives "Save: " plus the
        ' stored text or "[Error code = E01]". An empty code returns just "Save: " and leaves RS
        ' untouched.
        Dim s() As String = Split(errCode, "^")
        Dim rstr As String = s(1) + ": "
        If s(0) <> "" Then
            RS.Open(QryCheckRW("Select N From MD.ErrMsgs where C='" & Replace(s(0), "'", "''") & "'"))
            If Not RS.EOF Then
                If StrNull(RS.Fields(0).Value) <> "" Then
                    rstr = rstr & RS.Fields(0).Value
                Else
                    rstr = rstr & "[Error code = " & s(0) & "]"
                End If
            Else
                rstr = rstr & "[Error code = " & s(0) & "]"
            End If
            RS.Close()
        End If
        Return rstr
    End Function

    ''' <summary>
    ''' Returns date2 − date1 for two packed values in the unit p1 (Y, M, D, H, N or S, in either
    ''' case). Any other letter throws.
    ''' </summary>
    Public Function DTDF(ByRef p1 As Char, ByRef date1 As Long, ByRef date2 As Long) As Integer
        'date1 la bat dau
        'date2 can lon hon date1
        If (UCase(p1) = "Y") Then
            ' Floors the raw difference divided by Yfactor, so a year counts only once date2's
            ' month, day and time reach those of date1.
            Return CInt(Int((date2 - date1) / Yfactor))
        End If

        If (UCase(p1) = "M") Then
            ' Subtracts the month fields and adds twelve for each step in the year field. Day and
            ' time are ignored, so 31/1 to 1/2 counts as 1.
            Return CInt(Int(((date2 Mod Yfactor) / MFactor)) - Int(((date1 Mod Yfactor) / MFactor)) + (Int(date2 / Yfactor) - Int(date1 / Yfactor)) * 12)
        End If

        If (UCase(p1) = "D") Then
            Dim d1, d2, m1, m2, y1, y2, cd As Integer
            Dim sign As Integer
            Dim da1 As Long
            Dim da2 As Long
            ' The values are ordered so that da1 is the earlier one, and sign keeps the direction.
            ' Equal values return 0.
            If date2 > date1 Then 'Nghĩa lad chua den date2}
                da1 = date1
                da2 = date2
                sign = 1
            Else
                da1 = date2
                da2 = date1
                sign = -1
                If da1 = da2 Then
                    Return 0
                End If
            End If

            d1 = CInt(Int(((da1 Mod MFactor) / DFactor)))
            d2 = CInt(Int(((da2 Mod MFactor) / DFactor)))
            m1 = CInt(Int(((da1 Mod Yfactor) / MFactor)))
            m2 = CInt(Int(((da2 Mod Yfactor) / MFactor)))
            y1 = CInt(Int(da1 / Yfactor) + YearMedium)
            y2 = CInt(Int(da2 / Yfactor) + YearMedium)
            ' Adds the lengths of the whole months from da1's month up to, but not including,
            ' da2's month, then corrects with the two day numbers. For 30/1/2020 to 2/3/2020: 31 +
            ' 29 = 60, and 60 − 30 + 2 = 32. Time of day plays no part.
            While y1 < y2 Or (y1 = y2 And m1 < m2)
                cd = cd + monthdays(m1, y1)
                m1 = m1 + 1

                If y1 < y2 And m1 = 13 Then
                    m1 = 1
                    y1 = y1 + 1
                End If
            End While
            Return (cd - d1 + d2) * sign
        End If

        ' H, N and S divide the raw difference of the packed values by 3600, 60 or 1.
        If UCase(p1) = "H" Then
            Return CInt(Int((date2 - date1) / 3600))
        End If

        If UCase(p1) = "N" Then
            Return CInt(Int((date2 - date1) / 60))
        End If
        If UCase(p1) = "S" Then
            Return CInt(date2 - date1)
        End If
        Throw New Exception("Invalid Date part spec")
    End Function
    Public Function DateTimePart(ByVal tmp As Long, ByRef p1 As String) As Integer
        ' Isolates one field by taking Mod with the next larger factor and dividing by the field's
        ' own factor. Only Y adds 1976 back. An unknown part falls out of the Select and returns
        ' 0.
        Select Case UCase(p1)
            Case "Y"
                Return CInt(Int(tmp / Yfactor) + YearMedium)
            Case "M"
                Return CInt(Int((tmp Mod Yfactor) / MFactor))
            Case "D"
                Return CInt(Int((tmp Mod MFactor) / DFactor))
            Case "H"
                Return CInt(Int((tmp Mod DFactor) / HFactor))
            Case "N"
                Return CInt(Int((tmp Mod HFactor) / NFactor))
            Case "S"
                Return CInt((Int(tmp Mod NFactor)))
        End Select
    End Function
    ''' <summary>
    ''' Seconds per hour and per minute, with YearMedium as the year stored as 0. Constants can be
    ''' used anywhere in the module.
    ''' </summary>
    Private Const HFactor As Integer = 60 * 60 '3600
    Private Const NFactor As Integer = 60
    Private Const YearMedium As Integer = 1976
    ''' <summary>
    ''' Strips fields from the largest factor down, subtracting each one before the next division.
    ''' The result is month-first M/d/yyyy h:n:s with no zero padding. DBNull gives an empty string.
    ''' </summary>
    Public Function DateTimeStr(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim y As Integer = CInt(Int(tmp / Yfactor))
        tmp = tmp - y * Yfactor
        Dim M As Integer = CInt(Int(tmp / MFactor))
        tmp = tmp - M * MFactor
        Dim d As Integer = CInt(Int(tmp / DFactor))
        tmp = tmp - d * DFactor
        Dim h As Integer = CInt(Int(tmp / HFactor))
        tmp = tmp - h * HFactor
        Dim n As Integer = CInt(Int(tmp / NFactor))
        Dim s As Integer = CInt(tmp - n * NFactor)
        y = y + YearMedium
        Return M & "/" & d & "/" & y & " " & h & ":" & n & ":" & s
    End Function
    ''' <summary>
    ''' Uses the same breakdown but puts the day first, pads minutes to two digits and drops
    ''' seconds, for example 5/3/2020 7:05.
    ''' </summary>
    Public Function DateTimeStrVN(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim y As Integer = CInt(Int(tmp / Yfactor))
        tmp = tmp - y * Yfactor
        Dim M As Integer = CInt(Int(tmp / MFactor))
        tmp = tmp - M * MFactor
        Dim d As Integer = CInt(Int(tmp / DFactor))
        tmp = tmp - d * DFactor
        Dim h As Integer = CInt(Int(tmp / HFactor))
        tmp = tmp - h * HFactor
        Dim n As Integer = CInt(Int(tmp / NFactor))
        y = y + YearMedium
        Return d & "/" & M & "/" & y & " " & h & ":" & Right("0" & n, 2)
    End Function
    ''' <summary>
    ''' Day and month with the time but no year, for example 5/3 7:05.
    ''' </summary>
    Public Function DateTimeShortVN(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim y As Integer = CInt(Int(tmp / Yfactor))
        tmp = tmp - y * Yfactor
        Dim M As Integer = CInt(Int(tmp / MFactor))
        tmp = tmp - M * MFactor
        Dim d As Integer = CInt(Int(tmp / DFactor))
        tmp = tmp - d * DFactor
        Dim h As Integer = CInt(Int(tmp / HFactor))
        tmp = tmp - h * HFactor
        Dim n As Integer = CInt(Int(tmp / NFactor))
        Return d & "/" & M & " " & h & ":" & Right("0" & n, 2)
    End Function
    ''' <summary>
    ''' Drops the time of day and puts the month first.
    ''' </summary>
    Public Function DateStr(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim y As Integer = CInt(Int(tmp / Yfactor))
        tmp = tmp - y * Yfactor
        Dim M As Integer = CInt(Int(tmp / MFactor))
        tmp = tmp - M * MFactor
        Dim d As Integer = CInt(Int(tmp / DFactor))
        y = y + YearMedium
        Return M & "/" & d & "/" & y
    End Function
    Public Function DateStrVN(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim y As Integer = CInt(Int(tmp / Yfactor))
        tmp = tmp - y * Yfactor
        Dim M As Integer = CInt(Int(tmp / MFactor))
        tmp = tmp - M * MFactor
        Dim d As Integer = CInt(Int(tmp / DFactor))
        y = y + YearMedium
        Return d & "/" & M & "/" & y
    End Function
    ''' <summary>
    ''' Right(y, 2) keeps the last two year digits, for example 5/3/20.
    ''' </summary>
    Public Function DateShortVN(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim y As Integer = CInt(Int(tmp / Yfactor))
        tmp = tmp - y * Yfactor
        Dim M As Integer = CInt(Int(tmp / MFactor))
        tmp = tmp - M * MFactor
        Dim d As Integer = CInt(Int(tmp / DFactor))
        y = y + YearMedium
        Return d & "/" & M & "/" & Right(y, 2)
    End Function
    ''' <summary>
    ''' Expects seconds of the day, as TimeParse returns, rather than a full packed value. Minutes
    ''' are not padded: 30615 gives "8:30".
    ''' </summary>
    Public Function TimeStr(ByVal tmp As Object) As String
        If IsDBNull(tmp) Then Return ""
        Dim h As Integer = CInt(Int(tmp / HFactor))
        tmp = tmp - h * HFactor
        Dim n As Integer = CInt(Int(tmp / NFactor))
        Return h & ":" & n
    End Function
    ''' <summary>
    ''' The day comes from before the first '/', the month from between the two, and the year from
    ''' after the last. Text failing isAyDateExpr returns the default 0. Example: 15/3/2020 gives
    ''' 44·35942400 + 3·2764800 + 15·86400 = 1591056000.
    ''' </summary>
    Public Function DateParse(ByRef d As String) As Long
        If isAyDateExpr(d) Then
            Dim a1, i1, i2, y As Integer
            Dim So As Long
            a1 = InStr(d, "/")
            i1 = InStrRev(d, "/")
            If a1 > 0 And i1 > 0 And a1 < i1 Then
                y = CType(Right(d, Len(d) - i1), Integer)
                i2 = CType(Mid(d, a1 + 1, i1 - a1 - 1), Integer)
                a1 = CType(Left(d, a1 - 1), Integer)
                So = (y - YearMedium) * Yfactor + i2 * MFactor + a1 * DFactor
                Return So
            End If
        End If
    End Function
    Public Function DateTimeParse(ByRef d As String) As Long
        'Def: dd/ss/yyyy HH:nn:ss
        If d = "" Then Return 0
        ' Text that does not match the full date-time pattern is handled as a date alone by
        ' DateParse.
        If System.Text.RegularExpressions.Regex.IsMatch(d, AyDateTimeFormat) Then
            Dim a1, a2, i1, i2, i3, y, mo As Integer
            Dim So As Long
            a1 = InStr(d, "/")
            i1 = InStrRev(d, "/")
            ' a2 is the space before the time, i2 the first colon after it (the end of the hours),
            ' and i3 the last colon.
            a2 = InStr(d, " ")
            i2 = InStr(a2 + 1, d, ":")
            i3 = InStrRev(d, ":")
            If a1 > 0 And i1 > 0 And a1 < i1 Then
                'Tim khong thay => coi nhu nua dem
                If a2 = 0 Then
                    a2 = Len(d) + 1
                End If
                y = CType(Mid(d, i1 + 1, a2 - i1 - 1), Integer)
                mo = CType(Mid(d, a1 + 1, i1 - a1 - 1), Integer)
                a1 = CType(Left(d, a1 - 1), Integer)
                ' An invalid calendar date skips this block and returns the default 0.
                If (IsAyDate(y, mo, a1)) Then
                    So = (y - YearMedium) * Yfactor + mo * MFactor + a1 * DFactor
                    If i2 > a2 Then
                        'Lay gio 
                        So = So + CType(Mid(d, a2 + 1, i2 - a2 - 1), Double) * 3600
                        ' Hours above 23 return 0, even though they were already added.
                        If CType(Mid(d, a2 + 1, i2 - a2 - 1), Double) > 23 Then
                            Return 0 'Khong hop le
                        End If

                        ' With only one colon, i3 moves past the end, so the minutes run to the
                        ' end and no seconds are read. "15/3/2020 10:30" adds 36000 + 1800 to the
                        ' date value.
                        If i3 = i2 Then
                            i3 = Len(d) + 1
                        End If
                        'Lay phut
                        So = So + CType(Mid(d, i2 + 1, i3 - i2 - 1), Double) * 60
                        If i3 < Len(d) Then
                            So = So + (CType(Right(d, Len(d) - i3), Double))
                        End If
                    End If
                    Return So
                End If
            End If
        Else
            Return DateParse(d)
        End If
    End Function

    ''' <summary>
    ''' Returns seconds since midnight for H:mm or H:mm:ss. Empty text, text that does not match,
    ''' and hours above 23 all give 0. "8:30:15" gives 28800 + 1800 + 15 = 30615.
    ''' </summary>
    Public Function TimeParse(ByRef d As String) As Integer
        If d = "" Then Return 0
        If System.Text.RegularExpressions.Regex.IsMatch(d, AyTimeFormat) Then
            Dim a1, a2 As Integer
            Dim So As Integer
            a1 = InStr(d, ":")
            a2 = InStrRev(d, ":")
            If a1 = 0 Then
                So = 0
            Else
                'Lay gio 
                If CType(Left(d, a1 - 1), Double) > 23 Then
                    Return 0 'Khong hop le
                End If
                So = So + CType(Left(d, a1 - 1), Double) * 3600

                If a2 = a1 Then
                    a2 = Len(d) + 1
                End If
                'Lay phut
                So = So + CType(Mid(d, a1 + 1, a2 - a1 - 1), Double) * 60

                If a2 < Len(d) Then
                    So = So + (CType(Right(d, Len(d) - a2), Double))
                End If
            End If
            Return So
        End If
    End Function

    ''' <summary>
    ''' Removes quoted literals so the keyword and comment checks see only SQL text. A doubled quote
    ''' inside a literal is skipped as an escape. An unmatched opening quote ends the loop and
    ''' leaves the rest in place. Replace drops every identical copy at once. "where n='a;b'"
    ''' becomes "where n=".
    ''' </summary>
    Private Function SQLRemAttrs(ByVal q As String) As String
        'Loai bo tat ca cac phan tu nam giua 2 dau ' ' (paired character)
        Dim i As Integer = InStr(q, "'")
        While i > 0
            Dim j As Integer = InStr(i + 1, q, "'")
            While j > 0 AndAlso Mid(q, j + 1, 1) = "'"
                j = InStr(j + 2, q, "'") 'bo qua ky tu trong string
            End While
            If j = 0 Then Exit While
            Dim s As String = Mid(q, i + 1, j - i - 1) '' loai bo 2 dau '
            q = Replace(q, "'" + s + "'", "")
            i = InStr(i + 1, q, "'")
        End While
        Return q
    End Function
    ''' <summary>
    ''' Throws if, outside literals, the text contains ';' or any listed keyword followed by a
    ''' space, matched without regard to case. Otherwise it returns the input unchanged. Because
    ''' QryCheckRW first collapses whitespace to single spaces, a keyword followed by a tab or
    ''' newline there is still matched.
    ''' </summary>
    Public Function QryReadCheck(ByRef qry2Check As String) As String
        Dim s() As String
        Dim q As String = SQLRemAttrs(qry2Check)
        Dim i As Int16
        s = {";", "delete ", "update ", "insert ", "drop ", "alter ", "exec ", "into ", "create ", "rename "}
        For i = 0 To UBound(s)
            If InStr(1, q, s(i), CompareMethod.Text) > 0 Then
                Throw New Exception("Data update are disabled")
            End If
        Next
        Return qry2Check
    End Function
    ''' <summary>
    ''' True when no "--" remains once literals are removed, so a "--" inside a quoted value passes.
    ''' </summary>
    Private Function QryWriteCheck(ByRef qry2Check As String) As Boolean
        Dim q As String = SQLRemAttrs(qry2Check)
        Return (InStr(q, ANSI_SQL_COMMENT) = 0)
    End Function

    Public Function SQLCMDCheck(ByRef cmdstr As String) As String
        If Not QryWriteCheck(cmdstr) Then
            Throw New Exception("SQL comments are disabled")
        End If
        Return cmdstr
    End Function

    Public Function QryCheckRW(ByRef stmt As String) As String
        'Kiem tra luon comment: Khong cho phep trong cac cau lenh queries va thu tuc cua SQL Server
        'Change multipl space chars into 1 single char
        Dim qry As String = stmt
        ' Collapses each run of whitespace into one space, so the SELECT prefix and INTO tests see
        ' normalized text.
        qry = System.Text.RegularExpressions.Regex.Replace(qry.Trim(), "[\s]+", " ")
        ' Only text that starts with SELECT and contains INTO nowhere (literals included, case
        ' ignored) gets the keyword check. Anything else, such as "UPDATE t SET x=1", gets only
        ' the comment check.
        If qry.ToUpper.StartsWith("SELECT") And Not qry.ToUpper.StartsWith("SELECT INTO") And InStr(qry.ToUpper, "INTO") < 1 Then
            ' The checks run on the collapsed text. Both paths return stmt as it was passed.
            QryReadCheck(qry)
            Return stmt
        Else
            If QryWriteCheck(qry) Then
                Return stmt
            Else
                Throw New Exception("SQL comments are disabled")
            End If
        End If
    End Function

    ''' <summary>
    ''' A 32-day month slot keeps days 1–31 from carrying into the month field. Months are stored as
    ''' 1–12 directly, so a year needs 13 slots. MFactor is 2764800.
    ''' </summary>
    Public Const Yfactor As Long = 35942400 ' 13 * MFactor
    Public Const MFactor As Integer = 32 * 24 * 3600
    Public Const DFactor As Integer = 24 * 3600


End Module

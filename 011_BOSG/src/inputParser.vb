Option Strict Off
Imports System.Web
Imports ADODB
Imports JALBEZA
Imports JALBEZA.localsetting
Imports JALBEZA.databasesys
Imports System.Data.SqlClient
Imports System.Configuration

Public Module inputParser


    ''' <summary>
    ''' Holds RSCache values; RPTSQLClean is what removes entries, and only those older than its age
    ''' limit.
    ''' </summary>
    Public RPTSQLCache As New Hashtable()
    ''' <summary>
    ''' One cached query result: rst is a row-by-column grid of rowCount by colCount, colHdr holds
    ''' the column headers, and the remaining fields record the query, owner and report it came
    ''' from.
    ''' </summary>
    Public Structure RSCache
        Public EOF As Boolean
        Public colCount As Integer
        Public rowCount As Long
        Public colHdr() As String
        Public rst(,) As Object
        Public getRidAfterSeconds As String
        ''' <summary>
        ''' Compared with LocalSetting.SQLgetDate in RPTSQLClean; the entry is evicted once the
        ''' difference exceeds 43200 (12 * 3600).
        ''' </summary>
        Public storedTime As Long
        Public USchema As String
        Public UserID As String
        Public QryTime As Integer
        Public Qry, rptid, rpttitle, rpturl As String

    End Structure

    ''' <summary>
    ''' Works in two passes because removing from a Hashtable while For Each is enumerating it
    ''' throws; keys are gathered first, then removed. indx1 stops the scan after 129 keys, filling
    ''' slots 0 to 128, so further stale entries wait for a later call.
    ''' </summary>
    Public Sub RPTSQLClean()
        Dim outKeys(128) As Object
        Dim indx1 As Integer
        Dim rsc1 As RSCache
        For Each de As DictionaryEntry In RPTSQLCache
            ' The structure is unboxed into a local copy; Option Strict Off allows the implicit
            ' conversion from Object.
            rsc1 = de.Value
            ' Example: storedTime 1000 with SQLgetDate 44300 gives 43300, which is greater than
            ' 43200, so the key is queued for removal.
            If (LocalSetting.SQLgetDate - rsc1.storedTime) > 12 * 3600 Then
                outKeys(indx1) = de.Key
                indx1 += 1
                If indx1 > 128 Then
                    Exit For
                End If
            End If
        Next
        ' Only the filled slots 0 to indx1 - 1 are visited; any exception from Remove is swallowed
        ' so one bad key does not stop the others.
        For i1 = 0 To indx1 - 1
            Try
                RPTSQLCache.Remove(outKeys(i1))
            Catch ex1 As Exception

            End Try
        Next


    End Sub

    ''' <summary>
    ''' Expects tokens joined by "&amp;#" with "@" first. For example, "@&amp;#TODAY&amp;#-1" splits
    ''' into "@", "TODAY", "-1" and returns yesterday through AyDate then DateParse. Any exception,
    ''' such as a missing argument or a non-numeric offset, returns Expr unchanged, and so do text
    ''' without a leading "@" token and unknown keywords.
    ''' </summary>
    Public Function ParseExpr(ByRef Expr As String) As String
        Dim stmp() As String, indx1 As Integer
        Dim resp As String
        ' Binary comparison, so the separator must match exactly.
        stmp = Split(Expr, "&#", , CompareMethod.Binary)
        If stmp(0) = "@" Then
            Try
                Select Case stmp(1)
                    Case "NOW"
                        Return LocalSetting.DateTimeParse(LocalSetting.AyDateTime(DateAdd(DateInterval.Day, CInt(stmp(2)), Now)))
                    Case "TODAY"
                        Return LocalSetting.DateParse(LocalSetting.AyDate(DateAdd(DateInterval.Day, CInt(stmp(2)), Today)))
                    Case "YTD"
                        ' YTD, MTD and DAY ignore any argument and return only the current year,
                        ' month or day number.
                        Return CStr(Year(Today))
                    Case "MTD"
                        Return CStr(Month(Today))
                    Case "DAY"
                        Return CStr(Today.Day)

                    Case "SESSION"
                        Return CStr(Web.HttpContext.Current.Session(stmp(2)))

                    Case "REQUEST"
                        Return HttpContext.Current.Request(stmp(2))

                    Case Else
                        Return Expr
                End Select
            Catch ex As Exception
                Return Expr
            End Try

        Else
            Return Expr
        End If

    End Function
    Public RPTPARALLEL30 As New Hashtable
    Public Function parseQry(ByRef qry As String, ByRef sy_SQLFuncStart As String, ByRef sy_SQLFuncEnd As String, ByRef sy_SQLFundArgSepr As String) As String
        Dim indx1, stpos, EndPOs, lsFunc As Integer
        Dim stmp As String, CurDayStr As String, sy_SQLstr As String
        Dim dayresult As String
        Dim argArr() As String, today1 As Date

        'REPLACE SESSION VALUES
        sy_SQLstr = ""
        ' A non-empty BACKDATE session value replaces today as the base date for #D, @TODAY and
        ' the TODAY/AYTODAY functions, so dates are computed as of that stored day.
        If HttpContext.Current.Session("BACKDATE") <> "" Then
            today1 = ConvDate(HttpContext.Current.Session("BACKDATE"))
        Else
            today1 = Today
        End If


        '@SESSION() 
        indx1 = InStr(qry, "@S(")
        Do While indx1 > 0
            EndPOs = InStr(indx1 + 3, qry, ")", CompareMethod.Text)
            stmp = Mid(qry, indx1 + 3, EndPOs - indx1 - 3)
            qry = Replace(qry, "@S(" & stmp & ")", HttpContext.Current.Session(stmp))
            indx1 = InStr(indx1 + 5, qry, "@S(")
        Loop

        '@APPSETTING() 
        indx1 = InStr(qry, "@APP(")
        Do While indx1 > 0
            EndPOs = InStr(indx1 + 5, qry, ")", CompareMethod.Text)
            stmp = Mid(qry, indx1 + 5, EndPOs - indx1 - 5)
            qry = Replace(qry, "@APP(" & stmp & ")", ConfigurationManager.AppSettings(stmp).ToString)
            indx1 = InStr(indx1 + 7, qry, "@APP(")
        Loop

        '$R() - for Request value replace
        indx1 = InStr(qry, "$R(")
        Do While indx1 > 0
            EndPOs = InStr(indx1 + 3, qry, ")", CompareMethod.Text)
            stmp = Mid(qry, indx1 + 3, EndPOs - indx1 - 3)
            qry = Replace(qry, "$R(" & stmp & ")", Replace(HttpContext.Current.Request(stmp), "'", "''"))
            indx1 = InStr(indx1 + 5, qry, "$R(")
        Loop

        ' Handle the #D() function
        indx1 = InStr(qry, "#D(")
        Do While indx1 > 0
            EndPOs = InStr(indx1 + 3, qry, ")", CompareMethod.Text)
            stmp = Mid(qry, indx1 + 3, EndPOs - indx1 - 3)
            qry = Replace(qry, "#D(" & stmp & ")", LocalSetting.DateParse(LocalSetting.AyDate(DateAdd("d", CInt(stmp), today1))))
            indx1 = InStr(indx1 + 5, qry, "#D(")
        Loop

        'Handle the TODAY, it Cannot put onto sy_MSField
        indx1 = InStr(qry, "@TODAY")   'TODAY YYMMDD
        If indx1 > 0 Then
            qry = Replace(qry, "@TODAY", Right(Year(today1), 2) & Right("0" & Month(today1), 2) & Right("0" & DateAndTime.Day(today1), 2))
        End If

        '##################################
        'Handle all functions defined in the Database Definition
        '##################################
        lsFunc = Len(sy_SQLFuncStart)
        indx1 = InStr(1, qry, sy_SQLFuncStart, CompareMethod.Text)
        Do While indx1 > 0
            EndPOs = InStr(indx1 + lsFunc, qry, sy_SQLFuncEnd, CompareMethod.Text)
            stmp = Mid(qry, indx1 + lsFunc, EndPOs - indx1 - lsFunc)
            argArr = Split(stmp, sy_SQLFundArgSepr)
            ' Names match after Trim and UCase, so case does not matter; unknown names are
            ' replaced with an empty string.
            Select Case UCase(Trim(argArr(0)))
                Case "CURRENT_DATE"
                    dayresult = LocalSetting.SQLgetDate

                Case "DFACTOR"
                    ' dayresult is a String, so the number 86400 (24 * 3600) is converted
                    ' implicitly under Option Strict Off.
                    dayresult = 86400
                Case "DATATYPE"
                    dayresult = databasesys.SQLDataType(Trim(argArr(1)))

                Case "SUBSTRING"
                    ' Emits SubStr text directly from three trimmed arguments, for example
                    ' "SubStr(col, 1, 3)"; fewer than four parts throws IndexOutOfRange.
                    dayresult = "SubStr(" & Trim(argArr(1)) & ", " & Trim(argArr(2)) & ", " & Trim(argArr(3)) & ")"

                'Portal Functions
                Case "TODAY"
                    ' TODAY returns the AyDate form, while AYTODAY passes the same date through
                    ' DateParse as well.
                    dayresult = LocalSetting.AyDate(DateAdd(DateInterval.Day, CInt(argArr(1)), today1))

                Case "AYTODAY"
                    dayresult = LocalSetting.DateParse(LocalSetting.AyDate(DateAdd(DateInterval.Day, CInt(argArr(1)), today1)))
                Case "SQLDATEONLY"
                    dayresult = SQLDateOnly(Trim(argArr(1)))
                Case "SQLYEAR"
                    dayresult = SQLYear(Trim(argArr(1)))
                Case "SQLMONTH"
                    dayresult = SQLMonth(Trim(argArr(1)))
                Case "SQLDAY"
                    dayresult = SQLDay(Trim(argArr(1)))
                Case "SQLHOUR"  ' datetime value
                    dayresult = SQLHour(Trim(argArr(1)))
                Case "SQLMINUTE" 'datetime value
                    dayresult = SQLMinute(Trim(argArr(1)))
                Case "SQLMONTHONLY" 'Add 2008 - 11 - 15 for month end appraisal tool
                    dayresult = SQLMonthOnly(Trim(argArr(1)))
                Case "DTDF"
                    dayresult = LocalSetting.DTDF(CChar(Trim(argArr(1))), CLng(Trim(argArr(2))), CLng(Trim(argArr(3))))

                Case "SQLDATETIMEPARSE"
                    dayresult = SQLDateTimeParse(Trim(argArr(1)), CLng(Trim(argArr(2))))
                Case "SQLMODULO"
                    dayresult = databasesys.SQLModulo(Trim(argArr(1)), Trim(argArr(2)))
                Case "SUBSTR"
                    ' SUBSTR inserts only the word "SubStr"; its arguments are dropped from the
                    ' output.
                    dayresult = "SubStr"

                Case "SQLINSTR"
                    dayresult = databasesys.SQLInStr(Trim(argArr(1)), Trim(argArr(2)))
                Case "SQLLEFT"
                    dayresult = databasesys.SQLLeft(Trim(argArr(1)), CInt(Trim(argArr(2))))
                Case "SQLLEFTSTR"
                    dayresult = databasesys.SQLLeftSTR(Trim(argArr(1)), Trim(argArr(2)))
                Case Else
                    dayresult = ""
            End Select
            ' The whole original token text is rebuilt so that every identical call is replaced
            ' together; the search then resumes just past the start delimiter of the call just
            ' handled.
            qry = Replace(qry, sy_SQLFuncStart & stmp & sy_SQLFuncEnd, dayresult)
            indx1 = InStr(indx1 + lsFunc, qry, sy_SQLFuncStart, CompareMethod.Text)
        Loop
        ' SQLTOP is applied first, then ParseCharIndex, then ParseCharConcat, each working on the
        ' previous one's output.
        Return databasesys.ParseCharConcat(databasesys.ParseCharIndex(databasesys.SQLTOP(qry)))
    End Function

    Public Function parseQry(ByRef qry As String) As String
        ' Default delimiters: calls are written @F(name>arg>arg).
        Return parseQry(qry, "@F(", ")", ">")
    End Function

    ''' <summary>
    ''' Slot 0 of SyntaxStr is the type code. Slots 2 and 3 hold min and max, slot 4 the lookup
    ''' table, and higher slots per-type settings. Errors are appended as "code^Colname (detail);".
    ''' The conversion step runs only when errCode is empty, so an error already in errCode from an
    ''' earlier field makes this call return "".
    ''' </summary>
    Public Function parseInput(ByRef Conn As ADODB.Connection, ByRef RS1 As ADODB.Recordset, ByRef SyntaxStr() As String, ByRef errCode As String, ByRef Colname As String, ByRef inputName As String, ByRef fVal As String, ByRef dbtab As String, ByVal isNew As Boolean, ByRef followupSQL As String) As String
        Dim miniVal As String = ""
        Dim maxVal As String = ""
        Dim indx1 As Integer
        Dim stmp, sxren, validstr, retstr As String
        Dim bdptr, bdptr1 As Integer
        Dim usrPSWD As String
        Dim tstr() As String, retstr1() As String
        Dim idval As Boolean
        Dim colsize As Integer
        Dim idType As String
        Dim prefix As String
        Dim newPkStr, effVal, dbVal As Double
        retstr = ""
        idType = ""
        prefix = ""
        idval = False
        '#######################
        'Get the Min & Max Value Setting
        '#######################
        If SetORIndex(SyntaxStr(0), "D", "T", "O", "I", "N", "P") >= 0 Then
            miniVal = SyntaxStr(2)
            maxVal = SyntaxStr(3)
        End If
        '################
        'Handle According to Data Type
        '#################
        Select Case SyntaxStr(0)
            Case "D"
                ' A result of 0 means the date did not parse (error 4). Min and max go through
                ' parseQry, so limits such as #D(-30) are relative to today or BACKDATE.
                validstr = LocalSetting.DateParse(fVal)
                If validstr <> 0 Then
                    If miniVal <> "" Then
                        If LocalSetting.DTDF("d"c, validstr, LocalSetting.DateParse(parseQry(miniVal))) > 0 Then
                            errCode = errCode & "3^" & Colname & " (Min=" & miniVal & ");"
                        End If
                    End If
                    If maxVal <> "" Then
                        If LocalSetting.DTDF("d"c, validstr, LocalSetting.DateParse(parseQry(maxVal))) < 0 Then
                            errCode = errCode & "3^" & Colname & " (Max=" & maxVal & ");"
                        End If
                    End If
                Else
                    errCode = errCode & "4^" & Colname & " (" & fVal & ");"
                End If

            Case "O"
                ' Date-times compare in minutes ("n"). Unlike the D case, min and max are parsed
                ' directly without parseQry token expansion.
                validstr = LocalSetting.DateTimeParse(fVal)
                If validstr <> 0 Then
                    If miniVal <> "" Then
                        If LocalSetting.DTDF("n"c, validstr, LocalSetting.DateTimeParse(miniVal)) > 0 Then
                            errCode = errCode & "3^" & Colname & " (Min=" & miniVal & ");"
                        End If
                    End If
                    If maxVal <> "" Then
                        If LocalSetting.DTDF("n"c, validstr, LocalSetting.DateTimeParse(maxVal)) < 0 Then
                            errCode = errCode & "3^" & Colname & " (Max=" & maxVal & ");"
                        End If
                    End If
                Else
                    errCode = errCode & "4^" & Colname & " (" & fVal & ");"
                End If

            Case "T"
                ' Times use their own codes: 7 for a value outside the limits and 8 for one that
                ' does not parse.
                validstr = LocalSetting.TimeParse(fVal)
                If validstr <> 0 Then
                    If miniVal <> "" Then
                        If LocalSetting.DTDF("n"c, validstr, LocalSetting.TimeParse(miniVal)) > 0 Then
                            errCode = errCode & "7^" & Colname & " (Min=" & miniVal & ");"
                        End If
                    End If
                    If maxVal <> "" Then
                        If LocalSetting.DTDF("n"c, validstr, LocalSetting.TimeParse(maxVal)) < 0 Then
                            errCode = errCode & "7^" & Colname & " (Max=" & maxVal & ");"
                        End If
                    End If
                Else
                    errCode = errCode & "8^" & Colname & " (" & fVal & ");"
                End If

            Case "I", "N", "P"
                ' Without a minimum, negative numbers are rejected with "Min=0"; min and max
                ' strings convert implicitly to Double for the comparisons.
                stmp = RemNumSepr(fVal)
                If IsNumeric(stmp) Then
                    newPkStr = CDbl(stmp)
                    If miniVal <> "" Then
                        effVal = miniVal
                        If newPkStr < effVal Then
                            errCode = errCode & "5^" & Colname & " (Min=" & miniVal & ");"
                        End If
                    Else
                        If newPkStr < 0 Then
                            errCode = errCode & "5^" & Colname & " (Min=0);"
                        End If
                    End If

                    If maxVal <> "" Then
                        effVal = maxVal
                        If newPkStr > effVal Then
                            errCode = errCode & "5^" & Colname & " (Max=" & maxVal & ");"
                        End If
                    End If

                    ' Slot 5 is the allowed number of decimals: 3.456 with slot 5 = "2" rounds to
                    ' 3.46, which differs from 3.456, so error 5.5 is added.
                    If UBound(SyntaxStr) >= 5 Then
                        If IsNumeric(SyntaxStr(5)) Then
                            If Math.Round(newPkStr, CInt(SyntaxStr(5))) <> CDbl(stmp) Then
                                errCode = errCode & "5.5^" & Colname & " (" & fVal & ");"
                            End If
                        End If
                    End If

                Else
                    errCode = errCode & "6^" & Colname & " (" & fVal & ");"
                End If
        End Select
        '####################################################
        'Assign the Date Time Diff / change to database format
        '####################################################
        If errCode = "" Then
            Select Case SyntaxStr(0)
                Case "D", "O", "T"
                    retstr = validstr
                Case "I", "N"
                    retstr = stmp
                Case "P"
                    ' Percent input is stored as a fraction, so "15" becomes 0.15; note that it
                    ' converts fVal, not the separator-stripped stmp.
                    retstr = CDbl(fVal) / 100
                ' New rows only. Slots 5 to 8 give the ID minimum, maximum, padded length and ID
                ' type; the first two default to -1 and the length to 0. A request field named
                ' inputName_prefix switches to a user-typed number that is range-checked, padded
                ' to colsize and prefixed.
                Case "ID", "$AUTO"
                    If isNew Then
                        miniVal = -1
                        If UBound(SyntaxStr) >= 5 Then
                            If SyntaxStr(5) <> "" Then
                                miniVal = SyntaxStr(5)
                            End If
                        End If
                        maxVal = -1
                        If UBound(SyntaxStr) >= 6 Then
                            If SyntaxStr(6) <> "" Then
                                maxVal = SyntaxStr(6)
                            End If
                        End If
                        colsize = 0 'length
                        If UBound(SyntaxStr) >= 7 Then
                            If SyntaxStr(7) <> "" Then
                                colsize = SyntaxStr(7)
                            End If
                        End If
                        If UBound(SyntaxStr) >= 8 Then
                            idType = SyntaxStr(8)
                        End If
                        If HttpContext.Current.Request(inputName & "_prefix") <> "" Then
                            stmp = RemNumSepr(fVal)
                            If IsNumeric(stmp) Then
                                If CInt(stmp) < CInt(miniVal) Or CInt(stmp) > CInt(maxVal) Then
                                    errCode = errCode & "5^" & Colname & " (" & miniVal & " - " & maxVal & ");"
                                Else
                                    retstr = SQLCharConvert(HttpContext.Current.Request(inputName & "_prefix") & StrPadding(stmp, colsize))
                                End If
                            Else
                                errCode = errCode & "6^" & Colname & " (" & fVal & ");"
                            End If
                        Else

                            ' GetAutoID signals failure with -1, giving error 9 (over the high
                            ' limit), or -2, giving error 10; these are compared in their quoted
                            ' form.
                            retstr = "'" & GetAutoID(RS1, dbtab, inputName, fVal, miniVal, maxVal, colsize, idType) & "'"
                            If retstr = "'-1'" Then
                                errCode = errCode & "9^" & Colname & " (high=" & maxVal & ");"
                            ElseIf retstr = "'-2'" Then
                                errCode = errCode & "10^" & Colname & ";"
                            End If
                        End If
                    Else
                        ' On an existing row the submitted ID is kept as a character literal.
                        retstr = SQLCharConvert(fVal)
                    End If
                Case ">", "J", "J1" 'query substitution
                    sxren = "Select I From " & SyntaxStr(4) & " Where C='" & Replace(ExtractCodePart(fVal), "'", "''") & "'"
                    If SyntaxStr(0) = "J" Then
                        If iifarr(SyntaxStr, 6) <> "" Then
                            sxren = sxren & " And (" & parseQry(SyntaxStr(6)) & ")"
                        End If
                    ElseIf SyntaxStr(0) = ">" Then
                        If iifarr(SyntaxStr, 12) <> "" Then
                            sxren = sxren & " And (" & parseQry(SyntaxStr(12)) & ")"
                        End If
                    End If
                    Try
                        RS1.Open(sxren)


                        ' No matching row gives error 31, and any exception while opening or
                        ' reading gives 32; RS1 is closed after a successful read so the caller
                        ' can reuse it.
                        If RS1.EOF Then
                            errCode = errCode & "31^" & Colname & " (" & fVal & ");"
                        Else
                            retstr = "'" & RS1.Fields(0).Value & "'"
                        End If
                        RS1.Close()
                    Catch ex As Exception
                        errCode = errCode & "32^" & Colname & " (" & fVal & ");"
                    End Try

                ' Items count only when a comma follows them: "a,b,a," splits into a, b, a and an
                ' empty last part. The loop stops before the last part, giving "a,b,". A final
                ' item with no trailing comma is left out.
                Case "#" 'split the text expression ("," by default) (for pr2att table)
                    retstr = ""
                    If fVal <> "" Then
                        tstr = Split(fVal, ",")
                        For bdptr = 0 To UBound(tstr) - 1
                            ' Wrapping both sides in commas makes the check match whole items, so
                            ' "ab" is not treated as a duplicate of "b".
                            If InStr("," & retstr, "," & tstr(bdptr) & ",") = 0 Then
                                retstr = retstr & tstr(bdptr) & ","
                            End If
                        Next
                        tstr = Split(retstr, ",")
                        For bdptr = 0 To UBound(tstr) - 1
                            ' Queues one PR2ATT insert per distinct item, each ending with the
                            ' separator ChrW(338) & ChrW(191). The subfolder form value is
                            ' quote-escaped like the item.
                            followupSQL = followupSQL & "Insert Into PR2ATT(I, PR, ATT, Tab, Subfolder) Values ([~@][~A], '" & Replace(tstr(bdptr), "'", "''") & "', '" & dbtab & "', '" & Replace(HttpContext.Current.Request.Form("subfolder"), "'", "''") & "')" & ChrW(338) & ChrW(191)
                        Next bdptr

                        retstr = "'" & Replace(retstr, "'", "''") & "'"
                    End If
                Case "$"
                    ' The value is expanded as a query template, then quoted with single quotes
                    ' doubled.
                    retstr = "'" & Replace(parseQry(fVal), "'", "''") & "'"

                Case "%"
                    retstr = "'" & GetSQLExpr(Conn, RS1, fVal) & "'"

                Case "HASH"
                    retstr = "'" & BosBase.BUtils.HashKey(fVal) & "'"
                Case "ENC"
                    retstr = "'" & BosBase.BUtils.TBTEncrypt(fVal) & "'"
                Case "PWD"
                    ' Passwords are encrypted only on new rows; on updates the submitted text is
                    ' stored as given, with quotes escaped.
                    If isNew Then
                        retstr = "'" & BosBase.BUtils.TBTEncrypt(fVal) & "'"
                    Else
                        retstr = "'" & Replace(fVal, "'", "''") & "'"
                    End If
                Case "*>"
                    retstr = "'" & BosBase.BUtils.AyCompress(fVal) & "'"
                Case Else
                    ' Types with no case of their own fall back to SQLCharConvert.
                    retstr = SQLCharConvert(fVal)
            End Select
        End If
        Return retstr
    End Function
End Module

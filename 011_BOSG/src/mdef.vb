Imports System.Web
Imports System.Web.HttpContext
Imports JALBEZA
Imports JALBEZA.localsetting

Public Module mdef
    ''' <summary>
    ''' When True, checkLogin records each request that passes the login check through
    ''' mdefURLLogStart; when False, no tracker entries are added.
    ''' </summary>
    Public mdefURLLogEnable As Boolean
    ''' <summary>
    ''' Read by mdefURLLogStart: when True, the whole posted form is copied into each tracker entry;
    ''' otherwise FormData stays Nothing.
    ''' </summary>
    Public mdefURLLogFormData As Boolean
    ''' <summary>
    ''' One logged request as built by mdefURLLogStart. Being a structure, a copy is stored in the
    ''' hashtable, so changing a field later means writing the entry back.
    ''' </summary>
    Public Structure mdefURLLog
        Dim URL As String
        Dim UserID As String
        Dim USchema As String
        Dim AccessTime As Long
        Dim QueryString As String
        Dim FormData As String
        Dim IPAddress As String
        Dim HTTPS As String
    End Structure
    ''' <summary>
    ''' Shared by all requests and keyed by BosBase.BUtils.HashKey of the URL plus SQLgetDate. Every
    ''' read and write goes through SyncLock on its SyncRoot, as in mdefURLLogStart and
    ''' mdefURLLogClean.
    ''' </summary>
    Public mdefURLTrackers As New Hashtable

    ''' <summary>
    ''' Both are Char fields read by ReplaceNumX: Num_HangNghin takes the place of each "." and
    ''' Num_ThapPhan the place of each "," in formatted numbers.
    ''' </summary>
    Public Num_HangNghin, Num_ThapPhan As Char
    ''' <summary>
    ''' Swaps separators in three passes through a "#" marker so the two replacements do not undo
    ''' each other. With Num_HangNghin "," and Num_ThapPhan ".", "1,234.50" becomes "1#234.50", then
    ''' "1#234,50", then "1.234,50". Any "#" already in the input also ends up as Num_ThapPhan.
    ''' </summary>
    Public Function ReplaceNumX(ByVal strNum As String) As String
        Dim prs As String = ""
        prs = strNum
        prs = Replace(prs, ",", "#")
        prs = Replace(prs, ".", Num_HangNghin)
        prs = Replace(prs, "#", Num_ThapPhan)
        ReplaceNumX = prs
    End Function
    ''' <summary>
    ''' Builds a tracker for the current request from server variables and session values and stores
    ''' it under a key hashed from the URL and SQLgetDate. Two hits on the same URL with the same
    ''' SQLgetDate value share one key, so the later one replaces the earlier.
    ''' </summary>
    Private Sub mdefURLLogStart()
        Dim URI_Path As String = Current.Request.ServerVariables("URL")
        Dim thisID As String = BosBase.BUtils.HashKey(URI_Path & JALBEZA.localsetting.SQLgetDate)
        Dim tracker As mdefURLLog
        tracker.URL = URI_Path
        tracker.UserID = Current.Session("U_Login")
        tracker.USchema = Current.Session("U_Schema")
        tracker.AccessTime = JALBEZA.localsetting.SQLgetDate
        tracker.QueryString = Current.Request.ServerVariables("QUERY_STRING")
        ' Form.ToString gives the posted fields in URL-encoded form; this is skipped entirely
        ' unless mdefURLLogFormData is set.
        If mdefURLLogFormData Then tracker.FormData = Current.Request.Form.ToString
        tracker.IPAddress = Current.Request.ServerVariables("REMOTE_ADDR")
        tracker.HTTPS = Current.Request.ServerVariables("HTTPS")
        ' The lock is needed because the Hashtable is shared between concurrent requests; the
        ' check-then-add keeps Add from throwing on a duplicate key.
        SyncLock mdefURLTrackers.SyncRoot
            If mdefURLTrackers.ContainsKey(thisID) Then
                mdefURLTrackers.Item(thisID) = tracker
            Else
                mdefURLTrackers.Add(thisID, tracker)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Drops tracker entries whose AccessTime is more than 864000 SQLgetDate units old. Keys are
    ''' gathered first and removed after enumeration ends, since changing a Hashtable while
    ''' enumerating it makes the enumerator throw.
    ''' </summary>
    Public Sub mdefURLLogClean()
        Dim kk As Integer, ii As Integer
        ' The array has 10001 slots (indices 0 to 10000). The loop below stops once all are used,
        ' so one call removes at most 10001 entries and later calls take the rest.
        Dim rmlist() As Object = New Object(10000) {}
        Dim dentry As DictionaryEntry
        Dim chk As mdefURLLog
        SyncLock mdefURLTrackers.SyncRoot
            Dim mdefURLTracker As IDictionaryEnumerator = mdefURLTrackers.GetEnumerator
            While mdefURLTracker.MoveNext
                dentry = mdefURLTracker.Current
                ' Unboxes a copy of the stored structure; chk is only read here.
                chk = dentry.Value
                If JALBEZA.localsetting.SQLgetDate - chk.AccessTime > 864000 Then
                    rmlist(kk) = dentry.Key
                    kk += 1
                    ' kk reaches 10001 right after index 10000 is filled, which exits the loop
                    ' before any write past the end of rmlist.
                    If kk > 10000 Then Exit While
                End If
            End While
            For ii = 0 To kk - 1
                Try
                    ' Errors from Remove are swallowed so one bad key does not stop the rest from
                    ' being removed.
                    mdefURLTrackers.Remove(rmlist(ii))
                Catch
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Picks one of the ";"-separated entries of numstr at random and puts it in place of the fixed
    ''' host literal inside s. Random.Next has an exclusive upper bound, so UBound+1 lets every
    ''' entry be chosen: with "a;b;c", kk is 0, 1 or 2. The chosen index is kept in
    ''' Session("DBRRoBin").
    ''' </summary>
    Private Function CycleNumber(ByRef s As String, ByRef numstr As String) As String
        Dim strOptions() As String = Split(numstr, ";")
        ' A new Random is created on every call, seeded from the clock by default.
        Dim rndoption As New Random
        Dim kk As Integer = rndoption.Next(0, UBound(strOptions) + 1)
        Current.Session("DBRRoBin") = kk
        CycleNumber = Replace(s, "10.0.0.154", strOptions(kk))
    End Function
    ''' <summary>
    ''' A ";"-delimited list of schema IDs refused by OpenDB_Int. Each ID must be wrapped in
    ''' semicolons, e.g. ";S1;S2;", for the InStr test to find it. Shared by all requests.
    ''' </summary>
    Private mdefDBDenieds As String
    Public Function Get_mdefDBDenieds() As String
        Return mdefDBDenieds
    End Function
    Public Sub Set_mdefDBDenieds(ByRef val1 As String)
        mdefDBDenieds = val1
    End Sub

    ''' <summary>
    ''' Opens Conn for schema USRID. It refuses IDs listed in mdefDBDenieds, then reads AppSettings
    ''' key "C" &amp; USRID, decodes it with BosBase.BUtils.StrDec and swaps the host through
    ''' CycleNumber using the "DBVIPS" setting. Conn is replaced with a new connection, so the
    ''' caller's reference changes.
    ''' </summary>
    Private Sub OpenDB_Int(ByRef Conn As ADODB.Connection, ByRef USRID As String)
        ' The check wraps USRID in semicolons, so "S1" matches in ";S1;S2;" but not in ";S10;".
        ' The thrown message includes its own quote marks.
        If InStr(mdefDBDenieds, ";" & USRID & ";") > 0 Then Throw New Exception("""System is lock for maintenance. Please come back after 20-30 minutes!""")
        Conn = New ADODB.Connection
        Conn.Open(CycleNumber(BosBase.BUtils.StrDec(getGlobalVar("C" & USRID)), getGlobalVar("DBVIPS").ToString))
    End Sub

    ''' <summary>
    ''' Uses the schema held in Session("U_Schema"); for an explicit schema, use OpenDBUSR.
    ''' </summary>
    Public Sub OpenDB(ByRef Conn As ADODB.Connection)
        OpenDB_Int(Conn, Current.Session("U_Schema"))
    End Sub
    Public Sub OpenDBUSR(ByRef Conn As ADODB.Connection, ByRef USRID As String)
        OpenDB_Int(Conn, USRID)
    End Sub
    ''' <summary>
    ''' Conn is ByRef, so setting it to Nothing also clears the caller's variable; a second call on
    ''' that variable would then hit a Nothing reference.
    ''' </summary>
    Public Sub CloseDB(ByRef Conn As ADODB.Connection)
        Conn.Close()
        Conn = Nothing
    End Sub
    ''' <summary>
    ''' Only binds RS to Conn and sets CacheSize. The recordset is opened later by the query helpers
    ''' (ADOGetRows, GetSQLVal, readsysparam and others) through RS.Open.
    ''' </summary>
    Public Sub OpenRS(ByRef Conn As ADODB.Connection, ByRef RS As ADODB.Recordset)
        RS.ActiveConnection = Conn
        RS.CacheSize = 100
    End Sub
    ''' <summary>
    ''' Returns True when every later argument equals values(0) under late-bound comparison. With
    ''' zero or one argument the loop does not run and the result is True. SetAND(1, 1, 2) returns
    ''' False at i = 2.
    ''' </summary>
    Function SetAND(ByVal ParamArray values() As Object) As Boolean
        Dim i As Integer
        For i = 1 To values.Length - 1
            If CObj(values(0)) <> CObj(values(i)) Then Return False
        Next i
        Return True
    End Function
    ''' <summary>
    ''' Returns the position of the first later argument equal to values(0), so SetORIndex("b", "a",
    ''' "b") gives 2; returns -1 when none match. Position 0 is never returned, since it holds the
    ''' value being searched for.
    ''' </summary>
    Function SetORIndex(ByVal ParamArray values() As Object) As Short
        Dim i As Integer
        For i = 1 To values.Length - 1
            If CObj(values(0)) = CObj(values(i)) Then Return CShort(i)
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns arr(index1) when the index is within the array's upper bound; otherwise returns ""
    ''' rather than raising an error.
    ''' </summary>
    Function iifarr(ByRef arr() As String, ByRef index1 As Integer) As String
        If UBound(arr) >= index1 Then
            iifarr = arr(index1)
        Else
            iifarr = ""
        End If
    End Function

    ''' <summary>
    ''' Same bounds test as iifarr, returning 0 for out-of-range or non-numeric items. A numeric
    ''' string is converted implicitly to Integer, so "3.7" gives 4.
    ''' </summary>
    Function iifarri(ByRef arr() As String, ByRef index1 As Integer) As Integer
        If UBound(arr) >= index1 Then
            If IsNumeric(arr(index1)) Then
                iifarri = arr(index1)
            Else
                iifarri = 0
            End If
        Else
            iifarri = 0
        End If
    End Function
    ''' <summary>
    ''' decisions and Labels are parallel arrays: the label at the position of the first decision
    ''' equal to val is returned, or "" if none matches. Labels must have at least as many items as
    ''' decisions.
    ''' </summary>
    Function iifay(ByRef val As Object, ByRef decisions() As Object, ByRef Labels() As Object) As Object
        Dim i As Short
        For i = 0 To UBound(decisions)
            If val = decisions(i) Then Return Labels(i)
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Selection sort over rows 0 to max (inclusive) of a GetRows-style array whose first index is
    ''' the column and second the row, ordering ascending by CLng of column col. Swaps move only
    ''' columns copyFromCol to copyToCol (0 means up to the last column). For col values 3,1,2 with
    ''' max 2: row 0 swaps with row 1 giving 1,3,2, then row 1 swaps with row 2 giving 1,2,3.
    ''' </summary>
    Sub arraySort(ByRef outSet(,) As String, ByRef col As Integer, ByRef copyFromCol As Integer, ByRef copyToCol As Integer, ByRef max As Integer)
        'copy from copyFromColRange to copyToColRoeg
        Dim ii, iii, kk As Integer
        Dim i As Long, jj As Long, mm As Long
        ii = 0
        iii = 0
        Dim objTmp As String
        If copyFromCol > 0 Then iii = copyFromCol
        If copyToCol = 0 Then
            kk = UBound(outSet, 1)
        Else
            kk = copyToCol
        End If

        ' Each pass finds the smallest key after row ii. Only a strictly smaller key replaces mm,
        ' so among equal keys the first one found is kept.
        Do While ii < max
            mm = CLng(outSet(col, ii))
            jj = -1
            For i = ii + 1 To max
                If CLng(outSet(col, i)) < mm Then
                    mm = CLng(outSet(col, i))
                    jj = i
                End If
            Next
            ' jj stays -1 when no later row is smaller, which leaves row ii in place.
            If jj.CompareTo(-1) > 0 Then
                For i = iii To kk
                    objTmp = outSet(i, ii)
                    outSet(i, ii) = outSet(i, jj)
                    outSet(i, jj) = objTmp
                Next
            End If
            ii = ii + 1
        Loop
    End Sub
    ''' <summary>
    ''' True only when the whole string is one or more digit characters; "", "-1" and "1.5" all
    ''' return False.
    ''' </summary>
    Public Function isAyInteger(ByVal exprs As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(exprs, "^\d+$")
    End Function
    ''' <summary>
    ''' Returns the text before the first space, e.g. "05/12/2020 14:30" gives "05/12/2020"; a value
    ''' with no space comes back unchanged.
    ''' </summary>
    Public Function ExtractDatePart(ByVal d As String) As String
        If InStr(d, " ") > 0 Then
            ExtractDatePart = Left(d, InStr(d, " ") - 1)
        Else
            ExtractDatePart = d
        End If
    End Function
    ''' <summary>
    ''' Uses "00:00" as the result for input without a time part.
    ''' </summary>
    Public Function ExtractTimePart(ByVal d As String) As String
        ExtractTimePart = ExtractTimePart2(d, "00:00")
    End Function
    ''' <summary>
    ''' Takes everything after the first space, parses it with CDate and re-formats it as a short
    ''' time in the current culture; text after the space that CDate cannot parse makes it throw.
    ''' </summary>
    Private Function ExtractTimePart2(ByVal d As String, ByRef DefaultTime As String) As String
        If InStr(d, " ") > 0 Then
            ExtractTimePart2 = Right(d, Len(d) - InStr(d, " "))
            ExtractTimePart2 = FormatDateTime(CDate(ExtractTimePart2), DateFormat.ShortTime)
        Else
            ExtractTimePart2 = DefaultTime
        End If
    End Function
    'Trao doi gia tri ngay thang nam dd/mm/yyyy <-> mm/dd/yyyy
    Public Function swapDate(ByVal d As String) As String
        Dim l1, l2 As Integer
        l1 = InStr(d, "/")
        l2 = InStrRev(d, "/")
        ' l1 and l2 are the first and last slash, and fewer than two distinct slashes gives "".
        ' "12/05/2020" has slashes at 3 and 6, giving "05" & "/" & "12" & "/" & "2020"; the year
        ' part is whatever follows the last slash.
        If l1 = 0 Or l2 = 0 Or l1 = l2 Then swapDate = "" Else swapDate = Mid(d, l1 + 1, l2 - l1 - 1) & "/" & Left(d, l1 - 1) & "/" & Right(d, Len(d) - l2)
    End Function
    ''' <summary>
    ''' Swaps day and month first, then parses the date wrapped in "#" characters with CDate; input
    ''' that swapDate rejects reaches CDate as "##".
    ''' </summary>
    Public Function ConvDate(ByVal vDate As String) As Date
        ConvDate = CDate("#" & swapDate(vDate) & "#")
    End Function
    ''' <summary>
    ''' Returns False when qry contains any listed keyword anywhere, compared case-insensitively as
    ''' plain substrings, so a column named "lastupdate" or "intoDate" also fails. Only "create "
    ''' carries a trailing space. True means none was found.
    ''' </summary>
    Public Function CheckSQLQry(ByRef qry As String) As Boolean
        Dim upperQry() As String = New String() {"delete", "update", "insert", "drop", "alter", "exec", "into", "create ", "rename"}
        Dim ii As Short
        For ii = 0 To UBound(upperQry)
            If InStr(1, qry, upperQry(ii), CompareMethod.Text) > 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fills rst from rs.GetRows (first index field, second record) and returns True when at least
    ''' one row came back. A query failing CheckSQLQry leaves through Exit Function with the default
    ''' False, without opening rs. An empty result also returns False and leaves rst as it was.
    ''' </summary>
    Public Function ADOGetRows(ByRef rs As ADODB.Recordset, ByRef qry As String, ByRef rst(,) As Object) As Boolean
        If Not CheckSQLQry(qry) Then
            Exit Function
        End If
        rs.Open(qry)
        If Not rs.EOF Then
            rst = rs.GetRows()
            rs.Close()
            Return (True)
        Else
            rs.Close()
            Return False
        End If
    End Function
    ''' <summary>
    ''' Status codes: 201 when CheckSQLQry rejects the query; 0 when rs is opened and left open for
    ''' the caller to read and close; -1 when Open throws.
    ''' </summary>
    Public Function ADOReader(ByRef rs As ADODB.Recordset, ByRef qry As String) As Short
        If Not CheckSQLQry(qry) Then
            Return 201
        End If
        Try
            rs.Open(qry)
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reads one value from MD.sysparams by code. A matching row with a database null gives
    ''' Nothing, and no row gives ""; readSysParamCached relies on both comparing equal to "".
    ''' </summary>
    Public Function readsysparam(ByRef rs As ADODB.Recordset, ByRef param As String) As String
        rs.Open("select sysvalue from MD.sysparams where C='" & Replace(param, "'", "''") & "'")
        If Not rs.EOF Then
            ' IIf evaluates both branches before choosing, so the field value is read even when it
            ' is null; only the returned value differs.
            readsysparam = IIf(IsDBNull(rs.Fields(0).Value), Nothing, rs.Fields(0).Value)
        Else
            readsysparam = ""
        End If
        rs.Close()
    End Function

    'System param
    Public Function readsysconfig(ByRef rs As ADODB.Recordset, ByRef param As String) As String
        rs.Open("select sysvalue from sysparams where C='" & Replace(param, "'", "''") & "' And paramClass=0")
        If Not rs.EOF Then
            readsysconfig = IIf(IsDBNull(rs.Fields(0).Value), Nothing, rs.Fields(0).Value)
        Else
            readsysconfig = ""
        End If
        rs.Close()
    End Function

    ''' <summary>
    ''' writesysparam and writesysconfig differ only in the table passed to writesysparam0.
    ''' </summary>
    Public Sub writesysparam(ByRef RS As ADODB.Recordset, ByRef param As String, ByRef value As String)
        writesysparam0(RS, param, value, "MD.Sysparams")
    End Sub
    Public Sub writesysconfig(ByRef RS As ADODB.Recordset, ByRef param As String, ByRef value As String)
        writesysparam0(RS, param, value, "Sysparams")
    End Sub

    ''' <summary>
    ''' Upserts one parameter: a lookup with paramClass 0 decides between update ("U") and insert
    ''' ("I"). The built statement goes to databasesys.SQLExec with the sequence name, the table and
    ''' that command letter. Both param and paramval have single quotes doubled before being placed
    ''' in the text.
    ''' </summary>
    Private Sub writesysparam0(ByRef RS As ADODB.Recordset, ByRef param As String, ByRef paramval As String, ByRef paramTab As String)
        Dim itsQry As String, comm As String
        Dim itsOneQry As Boolean
        RS.Open("Select I From " & paramTab & " Where C='" & Replace(param, "'", "''") & "' And paramClass=0")
        If Not RS.EOF Then itsOneQry = True
        RS.Close()

        If itsOneQry Then
            comm = "U"
            itsQry = "update " & paramTab & " set sysvalue='" & Replace(paramval, "'", "''") & "' where C='" & Replace(param, "'", "''") & "' And paramClass=0"
        Else
            comm = "I"
            ' The insert text includes the "[~@]" token before the code value and is handed
            ' unchanged to databasesys.SQLExec along with the sequence name.
            itsQry = "insert into " & paramTab & "(I, C, sysvalue, paramClass) values ([~@]'" & Replace(param, "'", "''") & "','" & Replace(paramval, "'", "''") & "', 0)"
        End If
        databasesys.SQLExec(RS, itsQry, False, "BOS.BASETAB_SEQ", "", paramTab, -1, comm)
    End Sub
    ''' <summary>
    ''' Caches parameter values per session under "SYSPARAMVAL_" &amp; param. An empty or Nothing
    ''' value compares equal to "" in VB, so such parameters are never served from the cache and are
    ''' read from the database on every call.
    ''' </summary>
    Public Function readSysParamCached(ByRef rs As ADODB.Recordset, ByRef param As String) As String
        Dim sKey As String = "SYSPARAMVAL_" & param
        If Current.Session(sKey) <> "" Then
            Return Current.Session(sKey)
        End If
        readSysParamCached = readsysparam(rs, param)
        Current.Session(sKey) = readSysParamCached
    End Function
    ''' <summary>
    ''' Returns the first column of the first row as text, or "" when there is no row or the value
    ''' is null. When Open or the read throws, the result is the query text itself if
    ''' Session("debugmode") is "1", otherwise a short HTML error fragment, so callers cannot tell
    ''' an error from a value by type.
    ''' </summary>
    Public Function GetSQLVal(ByRef rs As ADODB.Recordset, ByRef Qry As String) As String
        Dim ts As String = ""
        Try
            rs.Open(Qry)
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then ts = rs.Fields(0).Value
            End If
            rs.Close()
        Catch ex As Exception
            If Current.Session("debugmode") = "1" Then
                ts = Qry
            Else
                ts = " <b>Error_GetSQL</b>"
            End If
        End Try
        GetSQLVal = ts
    End Function
    Sub BuildSQLPart(ByRef RS1 As ADODB.Recordset, ByRef tabSQL As String)
        Dim a, ab, a1 As Integer, cp, cp1 As String
        a = InStr(tabSQL, "(@")
        Do Until a = 0
            ab = InStr(a + 1, tabSQL, ")")
            cp = Mid(tabSQL, a + 2, ab - a - 2)
            ' Replace swaps every copy of the same token at once, so repeated uses of one name
            ' cost a single lookup.
            tabSQL = Replace(tabSQL, "(@" & cp & ")", GetSQLVal(RS1, "Select Stmt From MD.rptSQL Where C='" & cp & "'"))
            ' The search resumes two characters after the token start, so tokens inside inserted
            ' statements are expanded too, as long as they appear after that point.
            a = InStr(a + 2, tabSQL, "(@")
        Loop
    End Sub
    ''' <summary>
    ''' Only a "$" prefix does anything: chk drops the first character and the query then drops one
    ''' more, so "$:select 1" runs "select 1" and returns its first value. The "@" branch is empty,
    ''' so "@" and any other prefix return Nothing. Conn is not used.
    ''' </summary>
    Public Function GetSQLExpr(ByRef Conn As ADODB.Connection, ByRef RS1 As ADODB.Recordset, ByRef expr As String) As String
        Dim p As String = Nothing, chk As String
        chk = Right(expr, Len(expr) - 1)
        If Left(expr, 1) = "$" Then
            Return GetSQLVal(RS1, Right(chk, Len(chk) - 1))
        ElseIf Left(expr, 1) = "@" Then
        End If
        Return p
    End Function
    ''' <summary>
    ''' Computes the next code for column col in dbtab: the largest existing number under sprefix
    ''' plus one, else RangeStart, else Session("U_POSNAME") plus one when numeric. Returns "-1"
    ''' when the next number would pass RangeEnd, and "-2" when none of the starting sources apply.
    ''' Cond2 is ByRef and is overwritten with its inputParser.parseQry form.
    ''' </summary>
    Function GetAutoID(ByRef RS1 As ADODB.Recordset, ByVal dbtab As String, ByVal col As String, ByVal sprefix As String, ByRef RangeStart As Long, ByRef RangeEnd As Long, ByRef Padding As Short, ByRef Cond2 As String) As String
        Dim lmu As Long
        If Cond2 <> "" Then Cond2 = inputParser.parseQry(Cond2)
        RS1.Open(databasesys.SQLMaxColumn(dbtab, col, sprefix, Cond2))
        If Not IsDBNull(RS1.Fields(0).Value) Then
            lmu = CLng(RS1.Fields(0).Value) + 1
            ' A RangeEnd of 0 or less means no upper limit. RangeStart is only used when the table
            ' has no value yet; a maximum below RangeStart still continues from that maximum.
            If RangeEnd > 0 Then
                If lmu > RangeEnd Then
                    RS1.Close()
                    Return CStr(-1)
                End If
            End If
        ElseIf RangeStart > 0 Then
            lmu = RangeStart
        ElseIf IsNumeric(Current.Session("U_POSNAME")) Then
            lmu = CInt(Current.Session("U_POSNAME")) + 1
        Else
            RS1.Close()
            Return CStr(-2)
        End If
        RS1.Close()
        Dim tst As String
        ' Positive Padding zero-fills the number to that many digits after the prefix: prefix
        ' "PX", Padding 4 and number 42 give "PX0042".
        If Padding > 0 Then
            tst = CStr(lmu)
            GetAutoID = sprefix & StrPadding(tst, Padding)
            lmu = CLng(tst)
        ElseIf Padding < 0 Then
            tst = CStr(lmu)
            GetAutoID = CStr(sprefix) & StrPadding(tst, CShort(CShort(-Padding) - Len(CStr(sprefix))))
            lmu = CLng(tst)
        Else
            ' Zero Padding just appends the number, e.g. "PX42".
            GetAutoID = CStr(sprefix & CStr(lmu))
        End If
    End Function
    ''' <summary>
    ''' Saves idata under Item in the Remember table, updating an existing row or inserting a new
    ''' one. An empty idata is ignored and leaves any stored value as it was. The insert lists no
    ''' columns, so values go in positionally: Item first, then idata.
    ''' </summary>
    Public Sub Remember(ByRef RS As ADODB.Recordset, ByRef Item As String, ByVal idata As String)
        If idata = "" Then Exit Sub
        Dim sqlQuery As String
        Dim itsStatementR, itsOneQry As Boolean
        itsStatementR = False
        RS.Open("Select ItemData From Remember where Item='" & Replace(Item, "'", "''") & "'")
        If Not RS.EOF Then itsStatementR = True
        RS.Close()

        If itsStatementR Then
            sqlQuery = "Update Remember Set ItemData='" & Replace(idata, "'", "''") & "' Where Item='" & Replace(Item, "'", "''") & "'"
        Else
            sqlQuery = "Insert into Remember values('" & Replace(Item, "'", "''") & "','" & Replace(idata, "'", "''") & "')"
        End If
        ' Both the update and the insert are sent through RS.Open.
        RS.Open(sqlQuery)
    End Sub
    ''' <summary>
    ''' Returns the names of fields 1 to the last, joined with "^", skipping field 0: fields I, C, N
    ''' give "C^N". With only one field the loop is empty and that single name is returned.
    ''' </summary>
    Public Function getDbcols(ByRef RS As ADODB.Recordset, ByRef dbtab As String) As String
        Dim i As Short
        getDbcols = ""
        RS.Open(databasesys.GetSQLCols(dbtab))
        For i = 1 To RS.Fields.Count - 2
            getDbcols = getDbcols & RS.Fields(i).Name & "^"
        Next
        getDbcols = getDbcols & RS.Fields(RS.Fields.Count - 1).Name
        RS.Close()
    End Function

    ''' <summary>
    ''' Request's default indexer looks in the query string, form, cookies and server variables in
    ''' turn, so the value may come from any of them.
    ''' </summary>
    Public Function getPageStr(ByRef param As String) As String
        getPageStr = Current.Request(param)
    End Function
    ''' <summary>
    ''' Reads only posted form data, unlike getPageStr.
    ''' </summary>
    Public Function ReqFrmItem(ByRef item As String) As String
        Return Current.Request.Form(item)
    End Function
    ''' <summary>
    ''' Returns the raw, still URL-encoded value of param from querystring, matched
    ''' case-insensitively, or "" when absent. A leading "&amp;" is added only for the search, so
    ''' the first pair matches too. For "a=1&amp;b=2" and "b", i is 5 and moves to 7 past "b="; with
    ''' no later "&amp;", j becomes 8 and Mid returns "2".
    ''' </summary>
    Public Function ExtractQueryParam(ByVal querystring As String, ByVal param As String) As String
        Dim i, j As Integer
        Dim s As String
        s = ""
        i = InStr(1, "&" & querystring, "&" & param & "=", vbTextCompare)
        If i > 0 Then
            i = i + Len(param) + 1
            j = InStr(i, querystring, "&")
            If j = 0 Then j = Len(querystring) + 1
            s = Mid(querystring, i, j - i)
        End If
        ExtractQueryParam = s
    End Function
    ''' <summary>
    ''' Builds host[:port] followed by every folder of the current URL except the last segment (the
    ''' page) and any folder whose upper-case form equals sFolder, so sFolder has to be given in
    ''' upper case to be dropped. "/app/ADMIN/page.aspx" with sFolder "ADMIN" on port 8080 gives
    ''' "host:8080/app". No scheme is added.
    ''' </summary>
    Public Function GetURLBase(ByRef sFolder As String) As String
        Dim i As Integer
        Dim urlprefix As String, tempUrl As String
        urlprefix = Current.Request.ServerVariables("SERVER_NAME")
        tempUrl = Current.Request.ServerVariables("SERVER_PORT")
        If tempUrl <> "" Then tempUrl = ":" & tempUrl
        urlprefix = urlprefix & tempUrl
        tempUrl = Current.Request.ServerVariables("URL")
        Dim urlarr() As String = Split(tempUrl, "/")
        For i = 0 To UBound(urlarr) - 1
            If urlarr(i) <> "" Then
                If UCase(urlarr(i)) <> sFolder Then urlprefix = urlprefix & "/" & urlarr(i)
            End If
        Next
        GetURLBase = urlprefix
    End Function
    Public Function ASPQuery_String() As String
        ASPQuery_String = HttpContext.Current.Request.QueryString.ToString
    End Function

    ''' <summary>
    ''' Turns the current query string into hidden inputs so a form post can carry the same
    ''' parameters.
    ''' </summary>
    Public Function QueryStringClone() As String
        Return QueryStringClone(HttpContext.Current.Request.QueryString.ToString)
    End Function
    ''' <summary>
    ''' Each "name=value" pair becomes one hidden input, with both parts URL-decoded and then
    ''' attribute-encoded; pieces without "=" are skipped. Only the first "=" splits, so "a=b=c"
    ''' gives name "a" and value "b=c".
    ''' </summary>
    Public Function QueryStringClone(ByRef qry As String) As String
        Dim qrya() As String
        Dim ss As String = ""
        Dim i, j As Integer
        qrya = Split(qry, "&")
        For i = 0 To UBound(qrya)
            j = InStr(qrya(i), "=")
            If j > 0 Then ss = ss & "<input type='hidden' name='" & HtmlAttr(HttpContext.Current.Server.UrlDecode(Left(qrya(i), j - 1))) & "' Value='" & HtmlAttr(HttpContext.Current.Server.UrlDecode(Right(qrya(i), Len(qrya(i)) - j))) & "'>"
        Next
        QueryStringClone = ss
    End Function
    ''' <summary>
    ''' The output is placed inside single-quoted attributes, so apostrophes are turned into
    ''' &amp;#39; after HTML encoding.
    ''' </summary>
    Private Function HtmlAttr(ByVal s As String) As String
        Return Replace(HttpUtility.HtmlEncode(s), "'", "&#39;")
    End Function
    ''' <summary>
    ''' Returns the current query string with every named parameter and its value removed, via
    ''' qrystrDiff1.
    ''' </summary>
    Public Function getQueryStringLess(ByVal ParamArray params() As String) As String
        Dim ii As Integer
        getQueryStringLess = Current.Request.ServerVariables("QUERY_STRING")
        For ii = 0 To params.Length - 1
            getQueryStringLess = qrystrDiff1(getQueryStringLess, params(ii))
        Next
    End Function
    ''' <summary>
    ''' Same as getQueryStringLess, but works on the given string instead of the request.
    ''' </summary>
    Public Function qrystrDiff(ByVal qryStr As String, ByVal ParamArray params() As String) As String
        Dim ii As Integer
        For ii = 0 To params.Length - 1
            qryStr = qrystrDiff1(qryStr, params(ii))
        Next
        qrystrDiff = qryStr
    End Function
    ''' <summary>
    ''' Removes "param=value" using the value ExtractQueryParam finds. When "&amp;param=value" is
    ''' not present the pair can only be first, so it is removed without the "&amp;", and only if
    ''' the string starts with param. Removing "page" from "page=2&amp;x=1" leaves "&amp;x=1", and
    ''' the leading "&amp;" is then dropped to give "x=1".
    ''' </summary>
    Private Function qrystrDiff1(ByVal currQryStr As String, ByVal param As String) As String
        Dim tests As String = "&" & param & "=" & ExtractQueryParam(currQryStr, param)
        If InStr(1, currQryStr, tests, CompareMethod.Text) = 0 Then
            tests = Right(tests, Len(tests) - 1)
            If InStr(1, currQryStr, param, CompareMethod.Text) = 1 Then currQryStr = Replace(currQryStr, tests, "", 1, -1, CompareMethod.Text)
        Else
            currQryStr = Replace(currQryStr, tests, "", 1, -1, CompareMethod.Text)
        End If
        If Left(currQryStr, 1) = "&" Then currQryStr = Right(currQryStr, Len(currQryStr) - 1)
        qrystrDiff1 = currQryStr
    End Function

    ''' <summary>
    ''' Rebuilds "name=value&amp;..." from the current request for the given names, URL-encoding
    ''' each value. At least one name is required, since params(0) is read directly.
    ''' </summary>
    Function getqryparamstr(ByVal ParamArray params() As String) As String
        Dim i As Integer, s As String
        s = params(0) & "=" & HttpContext.Current.Server.UrlEncode(HttpContext.Current.Request(params(0)))
        For i = 1 To params.Length - 1
            s = s & "&" & params(i) & "=" & HttpContext.Current.Server.UrlEncode(HttpContext.Current.Request(params(i)))
        Next
        getqryparamstr = s
    End Function
    ''' <summary>
    ''' param and val are inserted as given, unlike inputHiddenStr, which encodes the request value.
    ''' </summary>
    Function inputHiddenVal(ByVal param As String, ByVal val As String) As String
        inputHiddenVal = "<input type=""hidden"" name=""" & param & """ Value=""" & val & """>"
    End Function
    Function inputHiddenStr(ByVal param As String) As String
        inputHiddenStr = "<input type=""hidden"" name=""" & param & """ Value=""" & HtmlAttr(Current.Request(param)) & """>"
    End Function
    ''' <summary>
    ''' The message is JavaScript-string-encoded before going inside the alert; the script then goes
    ''' back one page in history.
    ''' </summary>
    Public Function jsalert(ByRef msg As String) As String
        jsalert = "<script language='javascript'>alert(""" & HttpUtility.JavaScriptStringEncode(msg) & """);history.back();</script>"
    End Function
    Function RemoveLastChar(ByRef s As String) As String
        RemoveLastChar = Left(s, Len(s) - 1)
    End Function
    Function RemoveLastChar(ByRef s As String, ByRef n As Integer) As String
        RemoveLastChar = Left(s, Len(s) - n)
    End Function

    ''' <summary>
    ''' True when any character code is above 254, so a string of characters all at code 254 or
    ''' below returns False.
    ''' </summary>
    Public Function testUnicode(ByVal Str1 As String) As Boolean
        Dim MyChar() As Char = Str1.ToCharArray
        Dim iCharUnicode, i As Integer
        For i = 0 To MyChar.Length - 1
            iCharUnicode = AscW(MyChar(i))
            If iCharUnicode > 254 Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Left-pads Num with zeros to rLen characters, e.g. "42" with 5 gives "00042". A longer or
    ''' equal Num is returned unchanged, never cut. Spaces already inside Num are also turned into
    ''' "0", since Replace runs over the whole result.
    ''' </summary>
    Public Function StrPadding(ByRef Num As String, ByRef rLen As Short) As String
        If rLen > Len(Num) Then
            StrPadding = Replace(Space(CShort(rLen - Len(Num))) & Num, " ", "0")
        Else
            StrPadding = Num
        End If
    End Function
    ''' <summary>
    ''' As above, but pads with c; any spaces already in Num are replaced by c too.
    ''' </summary>
    Public Function StrPadding(ByRef Num As String, ByRef rLen As Short, ByRef c As String) As String
        If rLen > Len(Num) Then
            StrPadding = Replace(Space(CShort(rLen - Len(Num))) & Num, " ", c)
        Else
            StrPadding = Num
        End If
    End Function
    ''' <summary>
    ''' Fills FromDate and ToDate from the request, else from the session defaults, else from
    ''' computed values, and stores a new request value as the session default so later pages reuse
    ''' it. With backDay -1, FromDate is the first of the current month in day/month/year order;
    ''' otherwise backDay days are added to today, so -7 means a week back. ToDate falls back to
    ''' AyDate().
    ''' </summary>
    Public Sub DefaultSearchDate(ByRef FromDate As String, ByRef ToDate As String, ByRef backDay As Integer)
        Dim s1 As String
        FromDate = Current.Request("FromDate")
        s1 = Current.Session("defaultFromDate")
        If FromDate = "" Then
            If s1 <> "" Then
                FromDate = s1
            Else
                If backDay = -1 Then
                    FromDate = "1/" & DateAndTime.Month(Today) & "/" & DateAndTime.Year(Today)
                Else
                    FromDate = AyDate(DateAdd("d", backDay, Today))
                End If
            End If
        ElseIf s1 <> FromDate Then
            Current.Session("defaultFromDate") = FromDate
        End If
        ToDate = Current.Request("ToDate")
        s1 = Current.Session("defaultToDate")
        If ToDate = "" Then
            If s1 <> "" Then
                ToDate = s1
            Else
                ToDate = AyDate()
            End If
        ElseIf s1 <> ToDate Then
            Current.Session("defaultToDate") = ToDate
        End If
    End Sub
    'Decode
    Public Function BuildSearchStr(ByRef str0 As String) As String
        Dim i As Short, Result, str1 As String
        Dim a() As String
        str1 = ""
        a = Split(Current.Request(str0), ",")

        For i = 0 To UBound(a)
            str1 &= ChrW(CInt(a(i)))
        Next i
        i = InStr(str1, " - ")
        If i > 0 Then
            Result = Left(str1, i - 1)
        Else
            Result = str1
        End If
        BuildSearchStr = Replace(Result, "'", "`")
    End Function
    ''' <summary>
    ''' Same decoding as BuildSearchStr, but on the given string instead of a request value.
    ''' </summary>
    Public Function BuildSearchStr1(ByRef ReqStr As String) As String
        Dim i As Short, Result, str1 As String
        Dim a() As String
        str1 = ""
        a = Split(ReqStr, ",")

        For i = 0 To UBound(a)
            str1 &= ChrW(CInt(a(i)))
        Next i
        i = InStr(str1, " - ")
        If i > 0 Then
            Result = Left(str1, i - 1)
        Else
            Result = str1
        End If
        BuildSearchStr1 = Replace(Result, "'", "`")
    End Function
    ''' <summary>
    ''' params(0) is the text, followed by n search strings and then n replacements: ReplaceM("abc",
    ''' "a", "b", "1", "2") makes jj 2 and turns "abc" into "12c". Replacements run in order on the
    ''' running result, so a later search can match text an earlier replacement produced.
    ''' </summary>
    Public Function ReplaceM(ByVal ParamArray params() As String) As String
        Dim ii As Integer
        Dim jj As Short
        jj = (params.Length - 1) / 2
        For ii = 1 To jj
            params(0) = Replace(params(0), params(ii), params(ii + jj))
        Next
        ReplaceM = params(0)
    End Function
    ''' <summary>
    ''' True only when the login name is "administrator" in any letter case.
    ''' </summary>
    Public Function issysadmin() As Boolean
        If LCase(Current.Session("U_Login")) = "administrator" Then
            issysadmin = True
        Else
            issysadmin = False
        End If
    End Function

    ''' <summary>
    ''' U_ROLES must be a ";"-delimited list that also starts and ends with ";", e.g. ";A;P;", for a
    ''' role to be found; InStr's position is turned into True when non-zero.
    ''' </summary>
    Public Function isUserRole(ByRef RoleN As String) As Boolean
        isUserRole = CBool(InStr(Current.Session("U_ROLES"), ";" & RoleN & ";"))
    End Function

    ''' <summary>
    ''' Database nulls become 0 (CDblNull) or "" (StrNull); other values go through CDbl or CStr and
    ''' throw if they cannot convert.
    ''' </summary>
    Public Function CDblNull(ByVal s As Object) As Double
        If Not IsDBNull(s) Then
            CDblNull = CDbl(s)
        Else
            CDblNull = 0
        End If
    End Function
    Public Function StrNull(ByVal s As Object) As String
        If Not IsDBNull(s) Then
            StrNull = CStr(s)
        Else
            StrNull = ""
        End If
    End Function
    ''' <summary>
    ''' Formats num with prec decimals, turns commas into spaces and cuts a trailing ".00": 1234.5
    ''' with prec 2 gives "1 234.50", and 1234 gives "1 234". Non-numeric input returns "". The
    ''' separators come from FormatNumber, which follows the current culture.
    ''' </summary>
    Public Function InputFN(ByVal num As Object, ByRef prec As Short) As String
        InputFN = ""
        If IsNumeric(num) Then
            InputFN = Replace(FormatNumber(num, CInt(prec)), ",", " ")
            If Right(InputFN, 3) = ".00" Then InputFN = Left(InputFN, Len(InputFN) - 3)
        End If
    End Function

    ''' <summary>
    ''' CLng rounds to the nearest whole number, with halves going to the even neighbour, so 2.5
    ''' gives "2"; null gives "".
    ''' </summary>
    Public Function CIntF(ByVal s As Object) As String
        If Not IsDBNull(s) Then
            CIntF = CLng(s)
        Else
            CIntF = ""
        End If
    End Function
    ''' <summary>
    ''' FormatDouble, FMN and FMNull all group digits and then pass the result through ReplaceNumX,
    ''' so the separators shown are Num_HangNghin and Num_ThapPhan.
    ''' </summary>
    Public Function FormatDouble(ByVal value As Double, ByVal prec As Double) As String
        Return ReplaceNumX(FormatNumber(value, prec, , TriState.True))
    End Function

    Public Function FMN(ByVal s As Double, Optional ByRef n As Short = 0) As String
        Return ReplaceNumX(FormatNumber(s, CInt(n), , TriState.True))
    End Function
    ''' <summary>
    ''' Removes the space group separators that InputFN inserts.
    ''' </summary>
    Public Function RemNumSepr(ByVal num As String) As String
        RemNumSepr = Replace(num, " ", "")
    End Function
    ''' <summary>
    ''' Non-numeric input, including null, gives "".
    ''' </summary>
    Public Function FMNull(ByVal s As Object, Optional ByRef n As Integer = 0) As String
        If IsNumeric(s) Then FMNull = ReplaceNumX(FormatNumber(s, CInt(n), , TriState.True, )) Else FMNull = ""
    End Function
    ''' <summary>
    ''' Divides by mulp before formatting and hides zero: 1500 with mulp 1000 and n 1 formats 1.5.
    ''' Null or zero values give "".
    ''' </summary>
    Public Function FMNullF(ByVal s As Object, ByRef n As Integer, ByRef mulp As Integer) As String
        If Not IsDBNull(s) AndAlso s <> 0 Then FMNullF = ReplaceNumX(FormatNumber(s / mulp, CInt(n), , TriState.True, )) Else FMNullF = ""
    End Function
    ''' <summary>
    ''' Same as FMNullF, for a Double that cannot be null.
    ''' </summary>
    Public Function FMF(ByVal s As Double, ByRef n As Integer, ByRef mulp As Integer) As String
        If s <> 0 Then FMF = ReplaceNumX(FormatNumber(s / mulp, CInt(n), , TriState.True, )) Else FMF = ""
    End Function
    ''' <summary>
    ''' Case-insensitive search of Arr(0) to Arr(RealBound), so items past RealBound are ignored;
    ''' returns -1 when not found.
    ''' </summary>
    Public Function FindInArrByName(ByRef Arr() As String, ByRef colname As String, ByRef RealBound As Short) As Short
        Dim i As Short
        For i = 0 To RealBound
            If LCase(colname) = LCase(Arr(i)) Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Reads an appSettings value; a missing key gives Nothing, and calling ToString on it throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function getGlobalVar(ByRef var As String) As String
        Return System.Configuration.ConfigurationManager.AppSettings.Item(var).ToString
    End Function
    ''' <summary>
    ''' Posts params to url on this same site and returns the response body as text. The base
    ''' address is the scheme from HTTPS, the server name, the port unless it is 80, and the last
    ''' segment of APPL_MD_PATH unless it is "/ROOT"; a path ending in "/ROOT/bos" gives "/bos".
    ''' TOut is the WebRequest timeout in milliseconds.
    ''' </summary>
    Public Function SvrUrlFunc(ByRef url As String, ByRef params As String, ByRef TOut As Integer) As String
        Dim server_vars As String, Result As String
        If UCase(Current.Request.ServerVariables("HTTPS")) = "ON" Then
            server_vars = "https://"
        Else
            server_vars = "http://"
        End If

        server_vars = server_vars & Current.Request.ServerVariables("SERVER_NAME")

        Dim tname As String = Current.Request.ServerVariables("SERVER_PORT")
        If tname <> "" Then
            If tname = "80" Then
                tname = ""
            Else
                tname = ":" & tname
            End If
        End If
        server_vars = server_vars & tname

        tname = Current.Request.ServerVariables("APPL_MD_PATH")

        ' InStrRev finds the last "/", and the +1 keeps that slash in the result.
        tname = Right(tname, Len(tname) - InStrRev(tname, "/") + 1)
        If UCase(tname) = "/ROOT" Then tname = ""

        Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(server_vars & tname & url)
        'Prepare POST method syntax
        Dim reqst As System.IO.Stream
        ' params is sent unchanged as UTF-8 bytes under the form-urlencoded content type.
        Dim bytePostData As Byte() = System.Text.Encoding.UTF8.GetBytes(params)

        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        req.ContentLength = bytePostData.Length
        req.Timeout = TOut

        ' The request body is written and its stream closed before GetResponse is called, as
        ' WebRequest requires.
        reqst = req.GetRequestStream()
        Try
            reqst.Write(bytePostData, 0, bytePostData.Length)
        Finally
            reqst.Close()
        End Try

        Using res As System.Net.WebResponse = req.GetResponse()
            Using sr As New System.IO.StreamReader(res.GetResponseStream())
                Result = sr.ReadToEnd
            End Using
        End Using
        req = Nothing
        Return Result
    End Function

    ''' <summary>
    ''' Without an onChange, the field calls insertSepr on its own value when changed.
    ''' </summary>
    Public Function UINumeric(ByRef var As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String) As String
        Return "<input name=""" & var & """ value=""" & Selected & """ " & params & " onChange=" & IIf(onChange <> "", """" & onChange & """", """this.value=insertSepr(this.value)""") & ">"
    End Function
    ''' <summary>
    ''' An empty Val defaults to "1"; the box is checked when checkedVal equals Val exactly.
    ''' </summary>
    Public Function UICheckBox(ByRef Lbl As String, ByRef var As String, ByVal Val As String, ByRef checkedVal As String, ByRef fFocus As String) As String
        If Val = "" Then Val = "1"
        UICheckBox = "<input type='checkbox' name='" & var & "' Value='" & Val & "'" & IIf(checkedVal = Val, " checked", "") & " " & fFocus & ">" & Lbl
    End Function

    Public Function UIButton(ByRef Lbl As String, ByRef action As String) As String
        UIButton = "<input type='button' class='button' value='" & Lbl & "' onClick=""" & action & """>"
    End Function

    ''' <summary>
    ''' ValStr and LblStr are parallel "||"-separated lists: "1||2" with "Yes||No" gives two radios,
    ''' and the one whose value equals checkedVal is checked. LblStr needs at least as many items as
    ''' ValStr.
    ''' </summary>
    Public Function UIRadio(ByRef LblStr As String, ByRef var As String, ByRef ValStr As String, ByRef checkedVal As String, ByRef fFocus As String) As String
        Dim vals() As String, txts() As String
        Dim kk As Short, kkbound As Short
        vals = Split(ValStr, "||")
        txts = Split(LblStr, "||")
        kkbound = UBound(vals)
        UIRadio = ""
        For kk = 0 To kkbound
            UIRadio = UIRadio & "<input type='radio' name='" & var & "' value='" & vals(kk) & "'" & IIf(checkedVal = vals(kk), " checked", "") & " " & fFocus & ">" & txts(kk) & " "
        Next
    End Function
    ''' <summary>
    ''' Builds options from parallel "||" lists. notfoundDisp is both input and output: when True
    ''' and a non-empty Selected is not among the values, a selected "[x] - Not found" option is
    ''' added; when False in that case, it is set to True to tell the caller the value was missing.
    ''' </summary>
    Public Function UISelectStrO(ByRef Vals As String, ByRef Texts As String, ByVal Selected As String, ByRef notfoundDisp As Boolean) As String
        Dim i As Integer, vals1() As String, txts1() As String, itsFound As Boolean
        vals1 = Split(Vals, "||")
        txts1 = Split(Texts, "||")
        UISelectStrO = ""
        itsFound = False
        For i = 0 To UBound(vals1)
            UISelectStrO = UISelectStrO & "<option value=""" & vals1(i) & """"
            If vals1(i) = Selected Then itsFound = True : UISelectStrO = UISelectStrO & " selected"
            UISelectStrO = UISelectStrO & ">" & txts1(i) & "</option>"
        Next
        If notfoundDisp AndAlso Not itsFound AndAlso Selected <> "" Then
            UISelectStrO = UISelectStrO & "<option value=""" & Selected & """ Selected>[" & Selected & "] - Not found</option>"
        ElseIf Not notfoundDisp AndAlso Not itsFound AndAlso Selected <> "" Then
            notfoundDisp = True
        End If
    End Function

    ''' <summary>
    ''' Builds options from column 0 (value) and column 1 (text) of the query, with the same
    ''' notfoundDisp handling as UISelectStrO. RecCnt receives DBGet's row count; above 500 rows
    ''' nothing is built and "@" is returned so the caller can switch to an autocomplete field.
    ''' </summary>
    Public Function UISelectO(ByRef iRS As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef RecCnt As Short, ByRef notfoundDisp As Boolean) As String
        Dim sb As System.Text.StringBuilder
        Dim ii As Integer, itsFound As Boolean
        Dim ras As New DBGet(iRS, 100), preQry As String, sbl As Short
        itsFound = False
        ras.Open(qry)
        RecCnt = ras.rowCount
        If RecCnt > 500 Then Return "@" 'too many
        sb = New Text.StringBuilder
        Do While Not ras.EOF
            sb.Append("<option value=""" & ras(0) & """")
            ' Errors while comparing Selected with the row value are ignored, leaving that option
            ' unselected.
            Try
                If Selected = ras(0).ToString Then itsFound = True : sb.Append(" selected")
            Catch
            End Try
            sb.Append(">" & ras(1) & "</option>")
            ras.MoveNext()
        Loop
        ras.Close()
        If notfoundDisp AndAlso Not itsFound AndAlso Selected <> "" Then
            sb.Append("<option value=""" & Selected & """ Selected>[" & Selected & "] - Not found</option>")
        ElseIf Not notfoundDisp AndAlso Not itsFound AndAlso Selected <> "" Then
            notfoundDisp = True
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' firstOptions is "values$$texts", each half a "||" list for UISelectStrO. When empty, found
    ''' becomes True so that UISelectO later shows a missing Selected as "Not found".
    ''' </summary>
    Private Function UISelectStrO1(ByRef firstOptions As String, ByRef Selected As String, ByRef found As Boolean) As String
        If firstOptions = "" Then
            found = True
            Return ""
        Else
            Dim fopts() As String = Split(firstOptions, "$$")
            Return UISelectStrO(fopts(0), fopts(1), Selected, found)

        End If
    End Function

    Public Function UISelectStr(ByRef var As String, ByRef Vals As String, ByRef Texts As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String) As String
        ' This overload always passes True, so a missing Selected is always shown as a "Not found"
        ' option.
        UISelectStr = "<select name='" & var & "' " & params & IIf(onChange <> "", " onChange=" & onChange, "") & ">" & UISelectStrO(Vals, Texts, Selected, True) & "</select>"
    End Function
    ''' <summary>
    ''' Joins the extra options from firstOptions with the query options inside a select, and found
    ''' carries the missing-value state between them. Without extra options, found becomes True and
    ''' the query part adds the "Not found" option. With extra options that hold Selected, it stays
    ''' False and nothing is added. With extra options lacking Selected, it is set True there, and
    ''' the query part adds the option if the rows lack it too.
    ''' </summary>
    Public Function UISelectC(ByRef var As String, ByRef rs As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef firstOptions As String, ByRef firstOptionsOrder As Integer, ByRef params As String, ByRef onChange As String, ByRef autoActb As Boolean) As String
        Dim expandOpt As String
        Dim recCnt As Short, found As Boolean
        If Not CheckSQLQry(qry) Then Return ""
        expandOpt = UISelectStrO1(firstOptions, Selected, found)
        UISelectC = UISelectO(rs, qry, Selected, recCnt, found)
        ' Over 500 rows, returns either an autocomplete field via UIactb_ID with width 40 and
        ' double quotes in onChange escaped for the script, or a stop image with a message.
        If UISelectC = "@" Then
            If autoActb Then
                Return UIactb_ID(var, rs, qry, Selected, params & " size=40", Replace(onChange, """", "\"""))
            Else
                Return "<img src='../img/stop.gif'> Danh sách quá dài. Contact Admin về cấu hình"
            End If
        End If
        ' A blank first option is added only when no extra options exist and the query returned at
        ' least one row.
        If expandOpt = "" AndAlso recCnt >= 1 Then
            expandOpt = "<option value=''></option>"
        End If
        ' firstOptionsOrder 1 puts the extra options after the query options; any other value puts
        ' them first.
        If firstOptionsOrder = 1 Then
            UISelectC = UISelectC & expandOpt
        Else
            UISelectC = expandOpt & UISelectC
        End If
        UISelectC = "<select name='" & var & "' " & params & IIf(onChange <> "", " onChange=" & onChange, "") & ">" & UISelectC & "</select>"
    End Function
    Public Function UISelect(ByRef var As String, ByRef rs As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef firstOptions As String, ByRef firstOptionsOrder As Integer, ByRef params As String, ByRef onChange As String) As String
        Return UISelectC(var, rs, qry, Selected, firstOptions, firstOptionsOrder, params, onChange, True)
    End Function
    ''' <summary>
    ''' Removes the option whose opening tag is exactly &lt;option value="excl"&gt;, through the end
    ''' of its "&lt;/option&gt;"; that closing tag is 9 characters long, hence k + 8. A selected
    ''' option has " selected" in its tag, so it is not matched. Without a closing tag after it,
    ''' everything from the option onward is dropped.
    ''' </summary>
    Private Function UISelectExcl(ByRef str As String, ByRef excl As String) As String
        Dim j As String = InStr(str, "<option value=""" & excl & """>")
        If j > 0 Then
            Dim k As String = InStr(j + 1, str, "</option>", CompareMethod.Text)
            If k = 0 Then k = Len(str) - 8
            Return Left(str, j - 1) & Right(str, Len(str) - (k + 8))
        Else
            Return str
        End If
    End Function

    Public Function UISelectStr(ByRef var As String, ByRef Vals As String, ByRef Texts As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String, ByRef excl As String) As String
        Return UISelectExcl(UISelectStr(var, Vals, Texts, Selected, params, onChange), excl)
    End Function
    Public Function UISelect(ByRef var As String, ByRef rs As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef firstOptions As String, ByRef firstOptionsOrder As Integer, ByRef params As String, ByRef onChange As String, ByRef excl As String) As String
        Return UISelectExcl(UISelect(var, rs, qry, Selected, firstOptions, firstOptionsOrder, params, onChange), excl)
    End Function
    ''' <summary>
    ''' Builds a text input plus a script that fills a "&lt;var&gt;_text" array with "value - text"
    ''' entries from the query and attaches an actb object to document.bosfrm.&lt;var&gt;. The array
    ''' starts with an empty entry. A query rejected by CheckSQLQry returns "" even though the start
    ''' of the markup was already built.
    ''' </summary>
    Public Function UIactb(ByRef var As String, ByRef iRS As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String) As String
        Dim sb As New Text.StringBuilder
        sb.Append("<input name='" & var & "' " & params & " value='" & Selected & "' autocomplete=""off"">")
        sb.Append("<img src='../img/Icon_Select.gif' class='imggo' onClick=""actbinvoke(_" & var & "actb);""><script language='javascript'>var " & var & "_text = new Array(""""")
        If Not CheckSQLQry(qry) Then
            Return ""
        End If
        Dim ras As New DBGet(iRS, 100)
        ras.Open(qry)
        Do While Not ras.EOF
            sb.Append(", """ & ras(0) & " - " & ras(1) & """")
            ras.MoveNext()
        Loop
        ras.Close()
        sb.Append(");var _" & var & "actb = new actb(document.bosfrm." & var & ", " & var & "_text, """ & onChange & """);</script>")
        UIactb = sb.ToString
        sb = Nothing
    End Function

    ''' <summary>
    ''' Pairs a hidden field named var, holding the ID, with a visible "actb_&lt;var&gt;" text
    ''' field. The display text comes from the request's "actb_&lt;var&gt;" when present; otherwise,
    ''' given a Selected ID, it is looked up by rebuilding a query on the same table as qry.
    ''' </summary>
    Public Function UIactb_ID(ByRef var As String, ByRef iRS As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String) As String
        Dim tx As String = Current.Request("actb_" & var)
        If tx = "" AndAlso Selected <> "" AndAlso qry <> "" Then
            Dim jj, kk, ii As Integer
            ' The table is taken from the last " From " in qry up to the next space, so Mid yields
            ' " From <table>" and the lookup filters it on Selected. When the lookup throws, the
            ' lookup text itself is shown in the field.
            jj = InStrRev(qry, " From ", , CompareMethod.Text)
            If jj > 0 Then
                kk = InStr(jj + 6, qry, " ")
                If kk = 0 Then kk = Len(qry) + 1
                Try
                    iRS.Open("Select Cast(C As varchar(32)) || ' - ' || N" & Mid(qry, jj, kk - jj) & " Where I='" & Replace(Selected, "'", "''") & "'")
                    If Not iRS.EOF Then tx = iRS.Fields(0).Value
                    iRS.Close()
                Catch ex As Exception
                    tx = "Select Cast(C As varchar(32)) || ' - ' || N" & Mid(qry, jj, kk - jj) & " Where I='" & Replace(Selected, "'", "''") & "'"
                End Try

            End If
        End If

        Dim sb As New Text.StringBuilder
        Dim sbID As New Text.StringBuilder
        sb.Append("<input type='hidden' name='" & var & "' value='" & Selected & "'>")
        sb.Append("<input name='actb_" & var & "' " & params & " value='" & HtmlAttr(tx) & "' autocomplete=""off"">")
        sb.Append("<img src='../img/Icon_Select.gif' class='imggo' onClick=""actbinvoke(_" & var & "actb);""><script language='javascript'>var actb_" & var & "_text = new Array(""""")

        If Not CheckSQLQry(qry) Then
            Return ""
        End If
        Dim ras As New DBGet(iRS, 100)
        ras.Open(qry)
        Do While Not ras.EOF
            ' IDs and texts go into two arrays that both start with an empty entry, so the same
            ' index picks an ID and its text.
            sbID.Append(", """ & ras(0) & """")
            sb.Append(", """ & ras(1) & """")
            ras.MoveNext()
        Loop
        ras.Close()
        ' The actb callback copies actb_<var>_IDs[i] into the hidden field, then runs onChange if
        ' one was given.
        sb.Append(");var actb_" & var & "_IDs = new Array(""""" & sbID.ToString & ");var _" & var & "actb = new actb(document.bosfrm.actb_" & var & ", actb_" & var & "_text, ""document.bosfrm." & var & ".value=actb_" & var & "_IDs[i];" & IIf(onChange <> "", onChange, "") & """);</script>")
        UIactb_ID = sb.ToString
        sb = Nothing
        sbID = Nothing
    End Function

    ''' <summary>
    ''' Attaches an actb to a new input, reusing the "&lt;reusename&gt;_text" array written earlier
    ''' on the same page by UIactb or UIactbStr.
    ''' </summary>
    Public Function UIactbReuse(ByRef var As String, ByRef reusename As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String) As String
        UIactbReuse = ""
        UIactbReuse = "<input name='" & var & "' " & params & " value='" & Selected & "' autocomplete=""off"">" & "<script language='javascript'>var _" & var & "actb = new actb(document.bosfrm." & var & ", " & reusename & "_text, """ & onChange & """);</script>"
    End Function
    ''' <summary>
    ''' Like UIactb, but the entries come from parallel "||" lists rather than a query; Texts needs
    ''' at least as many items as Vals.
    ''' </summary>
    Public Function UIactbStr(ByRef var As String, ByRef Vals As String, ByRef Texts As String, ByVal Selected As String, ByRef params As String, ByRef onChange As String) As String
        Dim i As Integer, vals1() As String, txts1() As String
        vals1 = Split(Vals, "||")
        txts1 = Split(Texts, "||")
        Dim sb As New Text.StringBuilder

        sb.Append("<input name='" & var & "' " & params & " value='" & Selected & "' autocomplete=""off"">")
        sb.Append("<script language='javascript'>var " & var & "_text = new Array(""""")
        For i = 0 To UBound(vals1)
            sb.Append(", """ & vals1(i) & " - " & txts1(i) & """")
        Next
        sb.Append(");var _" & var & "actb = new actb(document.bosfrm." & var & ", " & var & "_text, """ & onChange & """);</script>")

        UIactbStr = sb.ToString
        sb = Nothing
    End Function

    ''' <summary>
    ''' Walks GetRows-style rows depth-first, where column 0 is the ID, columns 1 and 2 are shown as
    ''' "x - y", and column 3 is the parent ID, with null treated as "0". Each call scans every row
    ''' for children of Parent, so the cost grows with the square of the row count. Each level
    ''' indents by one more spacer.
    ''' </summary>
    Private Sub treeRecurse(ByRef rstab(,) As Object, ByRef Parent As String, ByRef Level As Short, ByRef Selected As String, ByRef txt As Text.StringBuilder)
        Dim myP As String, u As Short
        For k As Integer = 0 To UBound(rstab, 2)
            If IsDBNull(rstab(3, k)) Then myP = "0" Else myP = rstab(3, k)
            If myP = Parent Then
                txt.Append("<option value=""" & rstab(0, k) & """" & IIf(CStr(rstab(0, k)) = Selected, " selected", "") & ">")
                For u = 1 To Level
                    txt.Append(" &nbsp; &nbsp; ")
                Next
                txt.Append(rstab(1, k) & " - " & rstab(2, k))
                treeRecurse(rstab, rstab(0, k), Level + 1, Selected, txt)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The walk starts from parent "0", so only rows with parent 0 or null, and their descendants,
    ''' appear. An empty firstOptions becomes a blank option.
    ''' </summary>
    Public Function UITree(ByRef var As String, ByRef rs As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef firstOptions As String, ByRef params As String, ByRef onChange As String) As String
        Dim rstab(,) As Object
        Dim sb As New Text.StringBuilder
        If firstOptions = "" Then firstOptions = "<option value=""""></option>"
        sb.Append("<select name='" & var & "' " & params & IIf(onChange <> "", " onChange=" & onChange, "") & ">" & firstOptions)
        If ADOGetRows(rs, qry, rstab) Then
            treeRecurse(rstab, "0", 0, Selected, sb)
        End If
        sb.Append("</select>")
        UITree = sb.ToString
        sb = Nothing
    End Function

    ''' <summary>
    ''' Builds one checkbox per row, with column 0 as value and column 1 as label, checked when the
    ''' value appears in the comma-separated selected list. nextFocus is ByRef and gets the onClick
    ''' attribute appended, so the caller's string changes. A "[CHECK ALL]" box is added only when
    ''' more than one row came back.
    ''' </summary>
    Public Function UIMultipleSelect(ByRef inputName As String, ByRef RS As ADODB.Recordset, ByRef qry As String, ByRef selected As String, ByRef nextFocus As String, ByRef onClick As String) As String
        Dim i As Short
        Dim sb As New Text.StringBuilder

        nextFocus = nextFocus & IIf(onClick <> "", " onClick=""" & onClick & """", "")
        If Not CheckSQLQry(qry) Then
            Return ""
        End If
        RS.Open(qry)
        i = 0
        Do While Not RS.EOF
            i = i + 1
            sb.Append("<input type='checkbox' name=""" & inputName & """" & nextFocus & " value=""" & RS.Fields(0).Value & """")
            ' Commas are added at both ends so "1" does not match inside "10,11".
            If InStr("," & selected & ",", "," & RS.Fields(0).Value & ",") > 0 Then sb.Append(" checked")
            sb.Append(">" & RS.Fields(1).Value & "<br>")
            RS.MoveNext()
        Loop
        RS.Close()
        UIMultipleSelect = IIf(i > 1, "<input type='checkbox' name='" & inputName & "_HA' value='Y' onClick=""UIMultipleSelectAll(document.bosfrm,this,'" & inputName & "');" & onClick & """>[CHECK ALL]<br>", "") & sb.ToString
        sb = Nothing
    End Function

    ''' <summary>
    ''' Builds an image, an input and a hidden div holding a checkbox list from UIMultipleSelect
    ''' named inputname &amp; "_" with nothing checked; each click calls uiddmhsel for this input.
    ''' strict makes the input read-only.
    ''' </summary>
    Public Function uidd(ByRef inputname As String, ByRef iRS As ADODB.Recordset, ByRef qry As String, ByVal Selected As String, ByRef params As String, ByRef height As Integer, ByRef width As Integer, ByRef strict As Boolean) As String
        'Comments:Use for Multiple, 2-column and small range of data only
        uidd = "<img src='../img/Icon_select.gif' Class='imggo' id='" & inputname & "img' onClick=""uiddmh('" & inputname & "')""><input name='" & inputname & "' value=""" & Selected & """ " & params & IIf(strict, " readOnly", "") & " onKeydown=""if(isKey(event, 40))uiddmh('" & inputname & "', true)"")>" & "<div id='" & inputname & "_div' style='position:absolute;background:white;border:1px solid #ccc;display:none;height:" & height & "px;width:" & width & "px;overflow:auto'>" & UIMultipleSelect(inputname & "_", iRS, qry, "", "", "uiddmhsel('" & inputname & "')") & "</div>"
    End Function
    ''' <summary>
    ''' The UIDate, UIDateTime and UITime builders differ in size and maxlength, in dateprompt's
    ''' second argument, and in DoCal's fourth argument, which is 1 for date-time and null for date.
    ''' </summary>
    Public Function UIDate(ByRef inputName As String, ByRef Selected As String, ByRef params As String, ByRef NextFocus As String) As String
        UIDate = "<input name='" & inputName & "' value='" & Selected & "' size=8 maxlength=10 " & params & " onchange='this.value=dateprompt(this)'><img src='../img/browse.gif' class='imggo' onClick=""DoCal(document.bosfrm.elements['" & inputName & "'], null, '" & NextFocus & "', null);"">"
    End Function
    Public Function UIDateTime(ByRef inputName As String, ByRef Selected As String, ByRef params As String, ByRef NextFocus As String) As String
        UIDateTime = "<input name='" & inputName & "' value='" & Selected & "' size=14 maxlength=16 " & params & " onchange='this.value=dateprompt(this,true)'><img src='../img/browse.gif' class='imggo' onClick=""DoCal(document.bosfrm.elements['" & inputName & "'], null, '" & NextFocus & "', 1);"">"
    End Function
    Public Function UITime(ByRef inputName As String, ByRef Selected As String, ByRef params As String, ByRef NextFocus As String) As String
        UITime = "<input name='" & inputName & "' value='" & Selected & "' size=4 maxlength=5 " & params & "><img src='../img/browse.gif' class='imggo' onClick=""DoTime(document.bosfrm.elements['" & inputName & "'], null, '" & NextFocus & "');"">"
    End Function
    ''' <summary>
    ''' This overload runs onChange after dateprompt has normalised the value.
    ''' </summary>
    Public Function UIDate(ByRef inputName As String, ByRef Selected As String, ByRef params As String, ByRef onChange As String, ByRef NextFocus As String) As String
        UIDate = "<input name='" & inputName & "' value='" & Selected & "' size=8 maxlength=10 " & params & " onchange='this.value=dateprompt(this);" & onChange & "'><img src='../img/browse.gif' class='imggo' onClick=""DoCal(document.bosfrm.elements['" & inputName & "'], null, '" & NextFocus & "', null);"">"
    End Function
    Public Function UIDateTime(ByRef inputName As String, ByRef Selected As String, ByRef params As String, ByRef onChange As String, ByRef NextFocus As String) As String
        UIDateTime = "<input name='" & inputName & "' value='" & Selected & "' size=14 maxlength=16 " & params & " onchange='this.value=dateprompt(this,true);" & onChange & "'><img src='../img/browse.gif' class='imggo' onClick=""DoCal(document.bosfrm.elements['" & inputName & "'], null, '" & NextFocus & "', 1);"">"
    End Function

    ''' <summary>
    ''' Builds the page header: menu links for the user's groups organised by module, user and POS
    ''' links, navigation icons, a search box, and the working or back date. It reads Session U_ID,
    ''' U_POS, U_POSNAME, U_Login, BACKDATE and FINYEAR, and checks the roles "P" and "B".
    ''' </summary>
    Public Function HdrGen(ByRef RS As ADODB.Recordset) As String
        Dim idx As Short, n As Short, grpcount As Short, txt As Text.StringBuilder, grpcurr As String = Nothing
        Dim UICurrPos As String, U_POSNAME As String
        ' Slots 1 to 16 hold module names; slot 0 is unused because n is raised before storing.
        Dim grps(16) As String

        Dim backdate As String
        txt = New Text.StringBuilder()

        txt.Append("<div id='H_dn_mnu' style='position:absolute;display:none;'></div>")

        ' The "<!--NAV-->" marker is later replaced by group arrows when there are enough links.
        txt.Append("<table cellpadding=0 id='printhide1' width=100% class='hdrbar'><tr><td nowrap>" & "<a href='javascript:H_showU_Info()'>" & "<img src='../img/ays.gif' border=0 class='imggo'></a> <!--NAV-->")

        'grp nav
        UICurrPos = Current.Session("U_POS")
        U_POSNAME = Current.Session("U_POSNAME")

        RS.Open("select distinct menumodule.I, menumodule.C, menumodule.N, moduleCode, ModuleName, DirectURL From md.menuitem inner join md.menumodule on menumodule=menumodule.I" & " inner Join (Select menuItem From MD.MenuItem2UserGroup MI2 Inner Join MD.v_U2G U2G On MI2.UserGroup = U2G.G Where U2G.U=" & Current.Session("U_ID") & ") UPe On MenuItem.I=UPe.MenuItem" & " Where usetype=1 " & "Order By ModuleCode, menumodule.C")
        ' idx counts links and n counts module groups. A new span opens whenever moduleCode
        ' changes, which relies on the ORDER BY moduleCode. The loop ends once the sixteenth group
        ' has been opened and received its first link.
        Do While Not RS.EOF AndAlso n < 16
            idx = idx + 1
            If grpcurr <> RS.Fields("moduleCode").Value Then
                If grpcurr <> "" Then txt.Append("</span>")
                grpcurr = RS.Fields("moduleCode").Value
                n = n + 1
                grps(n) = RS.Fields("ModuleName").Value
                txt.Append("<span id='H_m_" & n & "' style='display:none'>")
            End If
            ' DirectURL, when present, is passed to expandmenu instead of the item ID.
            txt.Append("<a class='hdrlink' id='H_b_" & RS.Fields("I").Value & "' href=""javascript:expandmenu('" & IIf(IsDBNull(RS.Fields("DirectURL").Value), RS.Fields("I").Value, RS.Fields("DirectURL").Value) & "')"">" & RS.Fields("N").Value & "</a>")
            RS.MoveNext()
        Loop
        RS.Close()
        If idx > 0 Then
            txt.Append("</span>")
            ' With fewer than 7 links, all groups are shown. Otherwise one group is shown, taken
            ' from the U_menugrp cookie and reset to 1 when the cookie is empty or larger than n.
            If idx < 7 Then
                txt.Append("<script language='javascript'>function mnubar_showall(){for (var i=1;i<=" & n & ";i++) g_tag('H_m_' + i).style.display='inline';}mnubar_showall();</script>")
            Else
                txt.Append("<script language='javascript'>function H_func_run(){var u_menugrp=readCookie('U_menugrp');if (u_menugrp=='' || u_menugrp>" & n & "){u_menugrp='1';setCookie('U_menugrp',u_menugrp)}g_tag('H_m_' + u_menugrp).style.display='inline';")
                ' Arrows to step between groups appear with two or more groups, and a drop-down
                ' list of group names appears with three or more; the current group's entry is
                ' greyed.
                If n > 1 Then
                    grpcurr = " <img src='../img/L1.gif' class='imggo' onclick='H_shiftmgrp(-1, " & n & ")'> <img src='../img/R1.gif' class='imggo' onclick='H_shiftmgrp(1, " & n & ")'>"
                    If n > 2 Then
                        grpcurr = grpcurr & " <img id='H_HB1' src='../img/HB1.gif' class='imggo' onclick='H_showmgrp()'>"
                        grpcurr = grpcurr & "<table id='H_grpdiv' style='position:absolute;display:none;' bgcolor='#cccccc' cellpadding=2 cellspacing=1 width=160>"
                        For kk As Short = 1 To n
                            grpcurr = grpcurr & "<tr><td class='hdrgrp'><a id='H_a_" & CStr(kk) & "' href=""javascript:H_switchmgrp(" & kk & ");"" class='hdrgrplink'>" & grps(kk) & "</a></td></tr>"
                        Next
                        grpcurr = grpcurr & "</table>"
                        txt.Append("g_tag('H_a_' + u_menugrp).className='hdrlinkgray';")
                    End If
                    txt.Replace("<!--NAV-->", grpcurr)
                End If
                txt.Append("}H_func_run();</script>")

            End If
        End If

        txt.Append("</td><td align=right nowrap>" & "<a href='../UHome/preferences.aspx' class='pflink'>" & UCase(Current.Session("U_Login")) & "</a> | ")

        ' Role "P" users get a POS selector unless the APPLOCATION setting is "POS"; others see
        ' only the POS name. Since a literal 0 is passed, UISelectO's RecCnt receives a temporary.
        If isUserRole("P") AndAlso System.Configuration.ConfigurationManager.AppSettings.Item("APPLOCATION").ToString <> "POS" Then
            txt.Append("<select id='H_posid' class='hdrbarinputa' onChange='H_changePOS()'>" & UISelectO(RS, "Select I, C From POS Where EStatus>0 Order by C", UICurrPos, 0, True) & "</select>")
        Else
            txt.Append("<a href='javascript:H_showU_Info()' class='pflink'>" & U_POSNAME & "</a>")
        End If

        txt.Append(" &nbsp; <img src='../img/home.gif' class='imggo' Title='Home' onClick=""location.href='../UHome/UHome.aspx';""> <img src='../img/print2.gif' class='imggo' Title='Print Friendly' onClick='printfriend()'></a>&nbsp; <img src='../img/LogOut.gif' class='imggo' Title=""Logout"" onClick=""location.href='../logout.aspx';"">&nbsp; " & IIf(System.Configuration.ConfigurationManager.AppSettings.Item("APPLOCATION").ToString = "POS", "<iframe id='synchifrm' name='synchifrm' scrolling='no' FrameBorder='0' class='synchbox' src='../SYNCH/Synch.aspx'></iframe>", "") & "</td></tr></table>")

        txt.Append("<table id='printhide2' class='hdrbarlow' width='100%'><tr><td nowrap>&nbsp; <img src='../img/menuTree.gif' class='imggo' onclick=""location.href='../UHome/UMenuTree.aspx'"" Title='All menus'>&nbsp; <img src='../img/menuLast.gif' class='imggo' onclick=""location.href='../UHome/USQLCache.aspx'"" Title='Last reports'>&nbsp; <img id='H_shortcutsH' src='../img/menuSearch.gif' class='imggo' onclick='H_loadsc(event, false)' Title='Menu search: Ctrl(+Shift)-Q'><input id='H_shortcuts' size=40 class='hdrbarinputa' style='display:none'> <span id='H_sco' style='display:none'><input id='H_scnewW' type='checkbox' class='hdrbarinput'> new Window</span></td><td nowrap align=right>" & _
        "<input id='H_searchstr' value='[Search]' class='hdrbarinput' onFocus='H_thisselect(this)' size=22 onClick='H_loadsearchin()' onkeypress=""if(isKey(event, 13)) H_search();"">" & _
        "<input id='H_searchinH' size=7 class='hdrbarinput' value='Tìm trong' onClick='H_loadsearchin()'><select id='H_searchin' class='hdrbarinput' onKeypress=""if(isKey(event, 13)) H_search();"" style='display:none'><option value=''></option></select>" & _
        "<img src='../img/go.gif' class='imggo' onClick=""H_search();""> &nbsp;")

        backdate = Current.Session("BACKDATE")
        ' A session back date replaces today's date, shown in red with a Clear button.
        If backdate <> "" Then
            txt.Append("<font color='red'><b>Backdate: " & backdate & "</b></font>")
            txt.Append("<input class='hdrbarinputa' type='button' value='Clear' onClick='H_clrBackdate()'>")
        Else
            txt.Append("<b>" & JALBEZA.localsetting.AyDate & "</b> ")
        End If
        txt.Append("(" & Current.Session("FINYEAR") & ") ")
        ' Only role "B" gets the back date input.
        If isUserRole("B") Then
            txt.Append("<input id='H_backdate' class='hdrbarinput' size=8 value='" & IIf(backdate <> "", backdate, "[Back Date]") & "' onFocus='H_thisselect(this)' onKeypress=""if(isKey(event, 13)) H_setBackdate();"">")
        End If
        txt.Append("&nbsp;</td></tr></table><div width=100% id='H_printclose' style='display:none;padding:4px;margin-bottom:12px;border-bottom:#999 solid 1px'></div>")

        HdrGen = txt.ToString
        txt = Nothing
    End Function

    ''' <summary>
    ''' Per-user login state kept in ULocations. SessionSeed is how many sessions a user may hold;
    ''' SessionCurrent cycles from 1 to SessionSeed across logins.
    ''' </summary>
    Public Structure ULocationRecord
        Dim ULOGIN As String
        Dim UCOMPANY As String
        Dim LoginTime As Long
        Dim AuthType As Integer
        Dim IPAddress As String 'public ip
        Dim SessionHash As String
        Dim LogoutTime As Long
        Dim LastAccessTime As Long
        Dim SessionSeed As Integer
        Dim SessionCurrent As Integer
    End Structure
    ''' <summary>
    ''' Keyed by user ID and shared across requests. Values are structures, so every change reads a
    ''' copy, edits it and writes it back, always under SyncLock.
    ''' </summary>
    Public ULocations As New Hashtable
    ''' <summary>
    ''' Replaces the user's record with a fresh one and advances SessionCurrent as (old Mod
    ''' SessionSeed) + 1: with seed 3 it goes 1, 2, 3, 1. A new user starts at 1. LastAccessTime
    ''' starts equal to LoginTime.
    ''' </summary>
    Public Sub ULocationStart(ByRef UID As Long, ByRef ULOGIN As String, ByRef UCOMPANY As String, ByRef LoginTime As Long, ByRef AuthType As Integer, ByRef IPAddress As String, ByRef SessionHash As String, ByRef SessionSeed As Integer)
        Dim i As Integer
        Dim ULocationRec As ULocationRecord = Nothing
        ULocationRec.ULOGIN = ULOGIN
        ULocationRec.UCOMPANY = UCOMPANY
        ULocationRec.LoginTime = LoginTime
        ULocationRec.AuthType = AuthType
        ULocationRec.IPAddress = IPAddress
        ULocationRec.SessionHash = SessionHash
        ULocationRec.LastAccessTime = ULocationRec.LoginTime
        ULocationRec.SessionSeed = SessionSeed
        SyncLock ULocations.SyncRoot
            If ULocations.ContainsKey(UID) Then
                i = (ULocations.Item(UID).SessionCurrent Mod SessionSeed) + 1
                ULocationRec.SessionCurrent = i
                ULocations(UID) = ULocationRec
            Else
                ULocationRec.SessionCurrent = 1
                ULocations.Add(UID, ULocationRec)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Records the logout time and steps SessionCurrent back by one, never below 1; an unknown user
    ''' is ignored.
    ''' </summary>
    Public Sub ULocationEnd(ByRef UID As Long, ByRef logoutTime As Long)
        Dim ULocationRec As ULocationRecord = Nothing
        SyncLock ULocations.SyncRoot
            If ULocations.ContainsKey(UID) Then
                ULocationRec = ULocations.Item(UID)
                ULocationRec.LogoutTime = logoutTime
                If ULocationRec.SessionCurrent > 1 Then ULocationRec.SessionCurrent = ULocationRec.SessionCurrent - 1
                ULocations.Item(UID) = ULocationRec
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns "" when the request may proceed, else a login URL to redirect to. Without a session
    ''' login, the URL carries the current page for GET requests. With a login, the user's
    ''' ULocations record must exist (errcode 3000 otherwise), and when SessionSeed is 1 or less,
    ''' its SessionHash must equal the hash of this session ID (errcode 3001 otherwise); both
    ''' failures abandon the session. The URL log is written only when the result is "".
    ''' </summary>
    Public Function checkLogin() As String
        checkLogin = ""
        If Current.Session("U_Login") = "" Then
            checkLogin = "../login.aspx"
            If UCase(Current.Request.ServerVariables("REQUEST_METHOD")) = "GET" Then
                ' The "?" is added even when the query string is empty.
                checkLogin = checkLogin & "?pagelink=" & Current.Server.UrlEncode(Current.Request.ServerVariables("URL") & "?" & ASPQuery_String())
            End If
        Else
            'check Location status
            SyncLock ULocations.SyncRoot
                If ULocations.ContainsKey(Current.Session("U_ID")) Then
                    Dim ULocationRec As ULocationRecord = ULocations.Item(Current.Session("U_ID"))
                    ' With more than one allowed session, the hash check is skipped and only
                    ' LastAccessTime is updated.
                    If ULocationRec.SessionSeed > 1 Then
                    Else
                        If ULocationRec.SessionHash <> BosBase.BUtils.HashKey(Current.Session.SessionID) Then
                            checkLogin = "../login.aspx?errcode=3001"
                            Current.Session.Abandon()
                            ' Leaving with GoTo exits the SyncLock block, which releases the lock,
                            ' and skips the LastAccessTime update.
                            GoTo CheckUrlLog
                        End If
                    End If
                    ULocationRec.LastAccessTime = JALBEZA.localsetting.SQLgetDate
                    ULocations.Item(Current.Session("U_ID")) = ULocationRec
                Else
                    checkLogin = "../login.aspx?errcode=3000"
                    Current.Session.Abandon()
                End If
            End SyncLock
        End If
CheckUrlLog:
        'Check URL log
        If mdefURLLogEnable AndAlso checkLogin = "" Then Call mdefURLLogStart()
    End Function

    ''' <summary>
    ''' Builds paging controls for kk rows at iPageSize rows per page. The page count j is kk /
    ''' iPageSize rounded up, and at least 1: 45 rows of 10 give Int(4.5 + 1) = 5, while 40 rows
    ''' give 4. Controls appear only when j &gt; 1. A script copies them into a "pagingtop" element
    ''' if the page has one, and defines pagenav, which reloads with the current query minus "page"
    ''' plus the new page.
    ''' </summary>
    Public Function pageNavigate(ByVal kk As Integer, ByVal iPageSize As Integer, ByVal iPageCurrent As Integer) As String
        Dim i As Integer, j As Integer
        If kk <= iPageSize Then
            j = 1
        Else
            If kk Mod iPageSize = 0 Then
                j = Int(kk / iPageSize)
            Else
                j = Int(kk / iPageSize + 1)
            End If
        End If
        Dim jj As Integer, jjbound As Integer
        Dim sb As New Text.StringBuilder, s, qrystring, snavfi As String
        Dim qrystrEP As String() = New String() {"page"}
        sb.Append("<div id='pagingbottom'>")

        qrystring = HttpUtility.JavaScriptStringEncode(getQueryStringLess(qrystrEP))
        snavfi = "<A HREF=""javascript:pagenav("
        If j > 1 Then
            ' There is no previous link on page 1, nor when iPageCurrent is 0.
            If iPageCurrent <> 1 AndAlso iPageCurrent <> 0 Then
                sb.Append(snavfi)
                sb.Append(iPageCurrent - 1)
                sb.Append(");""><img src='../IMG/prev.gif' class='imggo' hspace=2 border=0></A>")
            End If
            sb.Append("<select name='goToPage' onchange=""pagenav(this.value);"">")
            For i = 1 To j
                If i = iPageCurrent Then sb.Append("<option value='" & i & "' selected>Trang " & i) Else sb.Append("<option value='" & i & "'>Trang " & i)
            Next
            sb.Append("</select>")
            If iPageCurrent < j Then
                sb.Append(snavfi)
                sb.Append(iPageCurrent + 1)
                sb.Append(");""><img src=../IMG/next.gif class='imggo' hspace=2 border=0></A>")
            End If
            sb.Append("&nbsp; Đến trang:")
            ' Direct links cover up to 10 pages on each side of the current one, clipped to 1..j:
            ' current page 15 of 30 gives pages 5 to 25.
            jj = IIf(iPageCurrent > 10, iPageCurrent - 10, 1)
            jjbound = IIf(iPageCurrent + 10 < j, iPageCurrent + 10, j)

            For i = jj To jjbound
                If i <> iPageCurrent Then
                    sb.Append(" " & snavfi & i & ");"">" & i & "</a>")
                Else
                    sb.Append(" <b><font color='red'>" & i & "</font></b>")
                End If
            Next
            sb.Append("</font>")
        End If
        sb.Append("</div>")
        sb.Append("<script language='javascript'>var toppagenav; var pbhtml=document.getElementById('pagingbottom');" & "if(pbhtml.innerHTML!='') {toppagenav=document.getElementById('pagingtop');" & "if (toppagenav!=null) {toppagenav.innerHTML=pbhtml.innerHTML;toppagenav.style.display='block';}}" & " function pagenav(p){location.href=""?" & qrystring & "&page=""+p;}</script>")
        pageNavigate = sb.ToString
        sb = Nothing
    End Function
    ''' <summary>
    ''' Returns the text before " - ", matching the "value - text" entries built by UIactb; "A01 -
    ''' Cash" gives "A01".
    ''' </summary>
    Public Function ExtractCodePart(ByRef str1 As String) As String
        Dim j As Short
        j = InStr(str1, " - ")
        If j > 0 Then
            ExtractCodePart = Left(str1, j - 1)
        Else
            ExtractCodePart = str1
        End If
    End Function

    ''' <summary>
    ''' Returns "" when a menu item with code Request("mnuid") is linked to one of the user's
    ''' groups, otherwise a refusal message.
    ''' </summary>
    Public Function checkmenupermission(ByRef RS As ADODB.Recordset) As String
        checkmenupermission = ""
        RS.Open("Select MenuItem.I From MD.MenuItem" & " inner Join (Select menuitem From MD.MenuItem2UserGroup MI2 Inner Join MD.v_U2G U2G On MI2.UserGroup = U2G.G Where U2G.U=" & Current.Session("U_ID") & ") UPe On MenuItem.I=UPe.MenuItem Where MenuItem.C='" & Replace(Current.Request("mnuid"), "'", "''") & "'")
        If RS.EOF Then checkmenupermission = "NO PERMISSION ON THIS MENU!"
        RS.Close()
    End Function
    ''' <summary>
    ''' Also requires the value of parameter pchk in the item's stored menuhref query string to
    ''' equal the same request parameter. A menuhref with no "?" is refused; for "x.aspx?t=1" and
    ''' pchk "t", the check passes only when Request("t") is "1".
    ''' </summary>
    Public Function checkmenupermission(ByRef RS As ADODB.Recordset, ByRef pchk As String) As String
        Dim i As Integer
        checkmenupermission = ""
        RS.Open("Select MenuItem.menuhref From MD.MenuItem" & " inner Join (Select menuitem From MD.MenuItem2UserGroup MI2 Inner Join MD.v_U2G U2G On MI2.UserGroup = U2G.G Where U2G.U=" & Current.Session("U_ID") & ") UPe On MenuItem.I=UPe.MenuItem Where MenuItem.C='" & Replace(Current.Request("mnuid"), "'", "''") & "'")
        If RS.EOF Then
            checkmenupermission = "NO PERMISSION ON THIS MENU!"
        Else
            i = InStr(RS.Fields(0).Value, "?")
            If i = 0 Then
                checkmenupermission = "NO PERMISSION ON THIS MENU (Wrong Spec)!"
            ElseIf ExtractQueryParam(Right(RS.Fields(0).Value, Len(RS.Fields(0).Value) - i), pchk) <> Current.Request(pchk) Then
                checkmenupermission = "NO PERMISSION ON THIS MENU (2)!"
            End If
        End If

        RS.Close()
    End Function
    ''' <summary>
    ''' Builds SQL text: D minus databasesys.SQLModulo(D, 86400).
    ''' </summary>
    Public Function SQLDateOnly(ByRef D As String) As String
        SQLDateOnly = D & " - " & databasesys.SQLModulo(D, 24 * 60 * 60)
    End Function
    ''' <summary>
    ''' SQL text form of ConvertYM, built from the given expressions Y and M.
    ''' </summary>
    Public Function SQLConvertYM(ByRef Y As String, ByRef M As String) As String
        SQLConvertYM = "(35942400*(" & Y & "-1976)+2764800*" & M & ")"

    End Function
    ''' <summary>
    ''' Adds 35942400 per year after 1976 plus 2764800 per month number: Y 1977 and M 2 give
    ''' 35942400 + 5529600 = 41472000, returned as text by implicit conversion.
    ''' </summary>
    Public Function ConvertYM(ByRef Y As Integer, ByRef M As Integer) As String
        ConvertYM = 35942400 * (Y - 1976) + 2764800 * M
    End Function

    Public Function SQLMonthOnly(ByRef D As String) As String
        SQLMonthOnly = "(" & D & " - " & databasesys.SQLModulo(D, 2764800) & ")"
    End Function
    ''' <summary>
    ''' Floor(D / 35942400) plus 1976, or plus 1975 for negative D; 41472000 gives Floor(1.15) +
    ''' 1976 = 1977.
    ''' </summary>
    Public Function SQLYear(ByRef D As String) As String
        SQLYear = "Floor(" & D & "/35942400)+Case When " & D & "<0 Then 1975 Else 1976 End"
    End Function
    ''' <summary>
    ''' The SQLModulo(D, 35942400) part divided by 2764800, plus 12 for negative D.
    ''' </summary>
    Function SQLMonth(ByRef D As String) As String
        Return "Case When " & D & "<0 Then 12 Else 0 End+Floor(" & databasesys.SQLModulo(D, 35942400) & "/2764800)"

    End Function
    ''' <summary>
    ''' The SQLModulo(D, 2764800) part divided by 86400, plus 32 for negative D. SQLHour and
    ''' SQLMinute use 86400/3600 and 3600/60 the same way.
    ''' </summary>
    Function SQLDay(ByRef D As String) As String
        SQLDay = "Case When " & D & "<0 Then 32 Else 0 End+Floor(" & databasesys.SQLModulo(D, 2764800) & "/86400)"
    End Function
    Function SQLHour(ByRef D As String) As String
        SQLHour = ("Floor(" & databasesys.SQLModulo(D, 86400) & "/3600)")
    End Function
    Function SQLMinute(ByRef D As String) As String
        SQLMinute = "Floor(" & databasesys.SQLModulo(D, 3600) & "/60)"
    End Function
    ''' <summary>
    ''' Parses d through inputParser.parseQry, then DateTimeParse, and subtracts num from the
    ''' result.
    ''' </summary>
    Public Function SQLDateTimeParse(ByRef d As String, ByRef num As Long) As Long
        Dim t_date As String = inputParser.parseQry(d)
        SQLDateTimeParse = DateTimeParse(t_date) - num
    End Function
End Module

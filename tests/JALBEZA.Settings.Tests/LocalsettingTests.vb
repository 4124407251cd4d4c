Imports Xunit

Public Class LocalsettingTests
    <Fact>
    Public Sub TypedDateTimePacksAndReadsBack()
        ' Dates are typed as day/month/year, without leading zeros.
        Dim typed As String = "15/3/2024 10:30"
        Dim packed As Long = localsetting.DateTimeParse(typed)
        Assert.Equal(1734863400L, packed)
        ' Converting back gives the typed text exactly, with no leading zeros added.
        Assert.Equal(typed, localsetting.DateTimeStrVN(packed))
        Assert.Equal("15/3/2024", localsetting.DateStrVN(packed))
        Dim dateOnly As String = "15/3/2024"
        ' Without the time the result is smaller by 37,800, which is 10 h 30 min in seconds, so
        ' the time of day adds seconds to the date's value.
        Assert.Equal(packed - 37800, localsetting.DateTimeParse(dateOnly))
    End Sub

    <Fact>
    Public Sub ImpossibleDatesAndHoursGiveZero()
        ' A day that does not exist in its month, the hour 24 and month 13 each give 0 rather than
        ' an exception.
        Assert.Equal(0L, localsetting.DateTimeParse("30/2/2024 10:00"))
        Assert.Equal(0L, localsetting.DateTimeParse("1/2/2024 24:00"))
        Assert.Equal(0L, localsetting.DateParse("1/13/2024"))
    End Sub

    <Fact>
    Public Sub QryCheckRWPassesReadsAndRefusesCommentsAndSecondStatements()
        ' A single read statement comes back unchanged, including the doubled spaces and the line
        ' break. The "--" and ";" inside the quoted literal are allowed.
        Assert.Equal("Select  N From T" & vbCrLf & "where C='a  b--;c'", localsetting.QryCheckRW("Select  N From T" & vbCrLf & "where C='a  b--;c'"))
        ' A second statement after a semicolon outside quotes makes the call throw.
        Assert.Throws(Of Exception)(Function() localsetting.QryCheckRW("Select N From T; Drop Table T"))
        ' A "--" comment outside quotes also makes the call throw, even in an update.
        Assert.Throws(Of Exception)(Function() localsetting.QryCheckRW("Update T Set N=1 -- all rows"))
        Assert.Equal("Update T Set N='--'", localsetting.QryCheckRW("Update T Set N='--'"))
    End Sub

    <Fact>
    Public Sub ErrorMessagesComeFromErrMsgs()
        Dim conn As New ADODB.Connection
        ' Each run uses a new database named with a GUID, so ErrMsgs starts with only the two rows
        ' inserted below.
        conn.Open("Provider=SQLOledb;Server=localhost;Database=settings_" & Guid.NewGuid().ToString("N"))
        Dim RS As New ADODB.Recordset With {.ActiveConnection = conn}
        RS.Open("Insert into MD.ErrMsgs values('E_PRICE', N'Chưa có giá')")
        RS.Open("Insert into MD.ErrMsgs values('UQ_E_PRICE', N'Trùng mã')")
        ' The part after "^" becomes the prefix, and the code before it is looked up in ErrMsgs.
        Assert.Equal("Lỗi: Chưa có giá", localsetting.getErrMsgDesc(RS, "E_PRICE^Lỗi"))
        ' An unknown code keeps the prefix, followed by the code in brackets.
        Assert.Equal("Lỗi: [Error code = E_NONE]", localsetting.getErrMsgDesc(RS, "E_NONE^Lỗi"))
        ' The constraint name quoted in the SQL Server message is looked up in ErrMsgs, and its
        ' text is returned in bold with "!".
        Assert.Equal("<b>Trùng mã!</b>", localsetting.getSQLExceptionMsg(RS, "Violation of UNIQUE KEY constraint 'UQ_E_PRICE'. Cannot insert"))
        conn.Close()
    End Sub
End Class

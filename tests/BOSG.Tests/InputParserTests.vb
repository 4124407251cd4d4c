Imports System.Web
Imports Xunit

''' <summary>
''' Checks inputParser's two entries. parseQry expands session, request, date and function macros in
''' a query. parseInput turns a typed value into a SQL literal according to a spec array. When a
''' value fails, parseInput appends "code^label (detail);" to errCode.
''' </summary>
Public Class InputParserTests
    <Fact>
    Public Sub ParseQryExpandsSessionRequestDateAndFunctionMacros()
        Dim ctx As HttpContext = NewRequest("name=O'Brien")
        ctx.Session("U_POS") = 12
        Dim qry As String = "Select I From T Where POS=@S(U_POS) And N='$R(name)' And D>=#D(1) And X=@F(DFACTOR) And @F(SQLLEFT>C>3)='abc'"
        Dim tomorrow As Long = JALBEZA.localsetting.DateParse(JALBEZA.localsetting.AyDate(Today.AddDays(1)))
        ' Request values are escaped, so O'Brien becomes O''Brien, and #D(1) becomes tomorrow's
        ' date in DateParse form.
        Assert.Equal("Select I From T Where POS=12 And N='O''Brien' And D>=" & tomorrow & " And X=86400 And Left(C, 3)='abc'", inputParser.parseQry(qry))
    End Sub

    <Fact>
    Public Sub ParseInputConvertsByTheSyntaxSpec()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        RS.Open("Insert into POS (I, C, EStatus) values (1, 'A', 1)")
        Dim errCode As String = "", followup As String = ""
        Assert.Equal("1734825600", inputParser.parseInput(Nothing, RS, {"D", "", "", ""}, errCode, "Ngày", "D", "15/3/2024", "T", True, followup))
        Assert.Equal("'1'", inputParser.parseInput(Nothing, RS, {">", "", "", "", "POS"}, errCode, "POS", "POS", "A - Station A", "T", True, followup))
        ' An S value comes back as N'...' with the quote split out as char(39).
        Assert.Equal("N'x'+char(39)+N'y'", inputParser.parseInput(Nothing, RS, {"S"}, errCode, "N", "N", "x'y", "T", True, followup))
        Assert.Equal("", errCode)
    End Sub

    <Fact>
    Public Sub ParseInputReportsValuesOutOfRangeOrUnknown()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        Dim errCode As String = "", followup As String = ""
        Assert.Equal("", inputParser.parseInput(Nothing, RS, {"N", "", "0", "100"}, errCode, "Qty", "Q", "1 500", "T", True, followup))
        Assert.Equal("5^Qty (Max=100);", errCode)
        errCode = ""
        inputParser.parseInput(Nothing, RS, {"N", "", "", "", "", "0"}, errCode, "Qty", "Q", "1.5", "T", True, followup)
        ' A sixth spec element of "0" makes 1.5 fail with code 5.5, while the 0 to 100 range above
        ' fails with code 5 and states the maximum.
        Assert.Equal("5.5^Qty (1.5);", errCode)
        errCode = ""
        inputParser.parseInput(Nothing, RS, {"D", "", "", ""}, errCode, "Ngày", "D", "30/2/2024", "T", True, followup)
        Assert.Equal("4^Ngày (30/2/2024);", errCode)
        errCode = ""
        inputParser.parseInput(Nothing, RS, {">", "", "", "", "POS"}, errCode, "POS", "POS", "Z", "T", True, followup)
        Assert.Equal("31^POS (Z);", errCode)
    End Sub
End Class

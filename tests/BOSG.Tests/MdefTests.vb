Imports System.Web
Imports Xunit

''' <summary>
''' Checks mdef's page helpers, each against a new database. The helpers covered are OpenDB with its
''' maintenance lock and checkLogin's verdict from the session and ULocationStart's record. The rest
''' are the HdrGen menu header, sysparam and sysconfig storage, GetSQLVal and UISelect. Every test
''' first calls Host's NewRequest or OpenPage, so the current request, session and settings exist
''' before any mdef call.
''' </summary>
Public Class MdefTests
    <Fact>
    Public Sub OpenDBOpensTheSchemasDatabaseOnThisMachine()
        Dim ctx As HttpContext = NewRequest()
        Dim schema As String = NewSchema("bosg_")
        ctx.Session("U_Schema") = schema
        Dim direct As New ADODB.Connection
        ' Opens the schema's database directly to plant a probe row, which the OpenDB connection
        ' must then see.
        direct.Open("Provider=SQLOledb;Server=localhost;Database=" & schema)
        Dim probe As New ADODB.Recordset With {.ActiveConnection = direct}
        probe.Open("Insert into MD.sysparams (I, C, sysvalue, paramClass) values (1, 'PROBE', 'here', '0')")

        Dim conn As ADODB.Connection = Nothing
        mdef.OpenDB(conn)
        Assert.Equal(1, conn.State)
        ' The connection names the local machine, not the server in the encrypted setting.
        Assert.Contains("Server=127.0.0.1;", conn.ConnectionString)
        Dim RS As New ADODB.Recordset
        mdef.OpenRS(conn, RS)
        Assert.Equal("here", mdef.readsysparam(RS, "PROBE"))
        mdef.CloseDB(conn)
        ' CloseDB also sets the caller's variable to Nothing.
        Assert.Null(conn)
        direct.Close()
    End Sub

    <Fact>
    Public Sub OpenDBRefusesASchemaLockedForMaintenance()
        NewRequest()
        Dim schema As String = NewSchema("bosg_")
        ' The denied list is ";"-delimited with ";" at both ends, as in ";bosg_x;".
        mdef.Set_mdefDBDenieds(";" & schema & ";")
        Try
            Dim conn As ADODB.Connection = Nothing
            Dim ex As Exception = Assert.Throws(Of Exception)(Sub() mdef.OpenDBUSR(conn, schema))
            Assert.Contains("lock for maintenance", ex.Message)
        Finally
            ' Cleared in Finally so the lock can't outlast this test when the assertion fails.
            mdef.Set_mdefDBDenieds("")
        End Try
    End Sub

    <Fact>
    Public Sub CheckLoginPassesALoggedInSession()
        Dim ctx As HttpContext = NewRequest()
        Dim uid As Long = New Random().Next(100000, 999999)
        ctx.Session("U_Login") = "an"
        ctx.Session("U_ID") = uid
        ' checkLogin passes because the recorded key is HashKey of this session's own id.
        mdef.ULocationStart(uid, "an", "AYUSR", JALBEZA.localsetting.SQLgetDate(), 1, "127.0.0.1", BosBase.BUtils.HashKey(ctx.Session.SessionID), 1)
        Assert.Equal("", mdef.checkLogin())
    End Sub

    <Fact>
    Public Sub CheckLoginSendsOthersToTheLoginPage()
        Dim ctx As HttpContext = NewRequest(query:="mnuid=5")
        Dim url As String = mdef.checkLogin()
        Assert.StartsWith("../login.aspx?pagelink=", url)
        ' The return link keeps the page's query URL-encoded, "?mnuid=5" as "%3fmnuid%3d5".
        Assert.EndsWith("%3fmnuid%3d5", url)

        Dim uid As Long = New Random().Next(100000, 999999)
        ctx = NewRequest()
        ctx.Session("U_Login") = "an"
        ctx.Session("U_ID") = uid
        ' A logged-in session with no ULocationStart record for its uid gets errcode 3000.
        Assert.Equal("../login.aspx?errcode=3000", mdef.checkLogin())

        mdef.ULocationStart(uid, "an", "AYUSR", JALBEZA.localsetting.SQLgetDate(), 1, "127.0.0.1", BosBase.BUtils.HashKey("another session"), 1)
        ctx = NewRequest()
        ctx.Session("U_Login") = "an"
        ctx.Session("U_ID") = uid
        ' A record whose key hashes a different session gets 3001 instead.
        Assert.Equal("../login.aspx?errcode=3001", mdef.checkLogin())
    End Sub

    <Fact>
    Public Sub HdrGenShowsTheMenusOfTheUsersGroups()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        For Each sql As String In {
            "Insert into MD.menumodule (I, C, N, moduleCode, ModuleName, DirectURL) values (1, 'M1', N'Bán hàng', 'A', N'Kinh doanh', NULL)",
            "Insert into MD.menumodule (I, C, N, moduleCode, ModuleName, DirectURL) values (2, 'M2', N'Nhập kho', 'B', N'Kho', NULL)",
            "Insert into MD.menuitem (I, N, menumodule, usetype, BOSK) values (10, N'Hóa đơn', 1, 1, NULL)",
            "Insert into MD.menuitem (I, N, menumodule, usetype, BOSK) values (20, N'Phiếu nhập', 2, 1, NULL)",
            "Insert into MD.MenuItem2UserGroup (MenuItem, UserGroup) values (10, 100)",
            "Insert into MD.MenuItem2UserGroup (MenuItem, UserGroup) values (20, 200)",
            "Insert into MD.v_U2G (U, G) values (7, 100)"}
            RS.Open(sql)
        Next
        Dim session As SessionState.HttpSessionState = HttpContext.Current.Session
        session("U_ID") = 7L
        session("U_Login") = "an"
        session("U_POSNAME") = "CHXD 01"
        session("FINYEAR") = "2024"
        session("U_ROLES") = ";S;"

        Dim hdr As String = mdef.HdrGen(RS)
        ' User 7 is only in group 100, so module 1 with item 10 shows and module 2 with item 20
        ' doesn't.
        Assert.Contains("<a class='hdrlink' id='H_b_1' href=""javascript:expandmenu('1')"">Bán hàng</a>", hdr)
        Assert.DoesNotContain("H_b_2", hdr)
        Assert.Contains(">AN</a>", hdr)
        Assert.Contains("CHXD 01", hdr)
        Assert.Contains("../SYNCH/Synch.aspx", hdr)
    End Sub

    <Fact>
    Public Sub SysparamsAreWrittenOnceAndRead()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        mdef.writesysparam(RS, "ESC_URL", "http://127.0.0.1:1/esc")
        ' The second write replaces the first instead of adding a row, and the quote survives.
        mdef.writesysparam(RS, "ESC_URL", "http://127.0.0.1:2/o'esc")
        Assert.Equal("http://127.0.0.1:2/o'esc", mdef.readsysparam(RS, "ESC_URL"))
        Assert.Equal("1", mdef.GetSQLVal(RS, "Select Count(*) From MD.sysparams"))
        Assert.Equal("", mdef.readsysparam(RS, "NONE"))

        mdef.writesysconfig(RS, "TDHSETTINGS", "x")
        Assert.Equal("x", mdef.readsysconfig(RS, "TDHSETTINGS"))
        ' Config and params are kept apart: a value written as config isn't read back as a param.
        Assert.Equal("", mdef.readsysparam(RS, "TDHSETTINGS"))
    End Sub

    <Fact>
    Public Sub GetSQLValReadsTheFirstValueOrReportsTheError()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        RS.Open("Insert into POS (I, C, EStatus) values (1, 'A', NULL)")
        Assert.Equal("A", mdef.GetSQLVal(RS, "Select C From POS Where I=1"))
        Assert.Equal("", mdef.GetSQLVal(RS, "Select EStatus From POS Where I=1"))
        ' A failing query returns this marker, or the SQL itself when debugmode is "1".
        Assert.Equal(" <b>Error_GetSQL</b>", mdef.GetSQLVal(RS, "Select Nothing From POS"))
        HttpContext.Current.Session("debugmode") = "1"
        Assert.Equal("Select Nothing From POS", mdef.GetSQLVal(RS, "Select Nothing From POS"))
    End Sub

    <Fact>
    Public Sub UISelectBuildsOptionsFromRows()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        RS.Open("Insert into POS (I, C, EStatus) values (1, 'A', 1)")
        RS.Open("Insert into POS (I, C, EStatus) values (2, 'B', 1)")
        Assert.Equal("<select name='pos' class='x'><option value=''></option><option value=""1"">A</option><option value=""2"" selected>B</option></select>",
                     mdef.UISelect("pos", RS, "Select I, C From POS Order By C", "2", "", 0, "class='x'", ""))
        ' A value with no matching row is appended as a selected "[9] - Not found" option.
        Assert.EndsWith("<option value=""9"" Selected>[9] - Not found</option></select>",
                        mdef.UISelect("pos", RS, "Select I, C From POS Order By C", "9", "", 0, "", ""))
        ' A query containing ";" yields an empty string.
        Assert.Equal("", mdef.UISelect("pos", RS, "Select I, C From POS; Delete From POS", "", "", 0, "", ""))
    End Sub
End Class

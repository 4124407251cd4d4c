' The back-office libraries' example. It plays the ASP.NET host's part for one request (a form post
' in a logged-in session, app settings as web.config gives them) and calls the pages' entries
' mdef.OpenDB, PreEval.validate and EvalTR.WaterEval on the stand-in database, printing what they return.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState

Module Program
    Sub Main()
        ' The host: the application's virtual path, the request with its form items and its session.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New HttpRequest("Basetab.aspx", "http://127.0.0.1/bos/Basetab.aspx", "tab=CUSTOMER"), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = ctx
        Dim form As NameValueCollection = ctx.Request.Form
        Writable(form)
        form("C") = "KH01"
        form("ShortN") = "An Phát"
        form("TaxCode") = "0100109106"
        Dim session As HttpSessionState = ctx.Session
        session("U_Login") = "an"
        session("U_ID") = 7L
        session("U_Schema") = "AYUSR"
        session("U_POS") = 1001
        session("U_POSNAME") = "1001"
        session("DBYEAR") = "2011"

        ' web.config's C<schema>: the encrypted connection string, naming the database server's usual address.
        Dim settings As NameValueCollection = ConfigurationManager.AppSettings
        Writable(settings)
        settings("CAYUSR") = BosBase.BUtils.TBTEncrypt("Provider=SQLOledb;Server=10.0.0.154;Database=backoffice_" & Now.ToString("yyyyMMddHHmmss"))

        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDB(conn)
        Console.WriteLine("mdef.OpenDB: state " & conn.State & ", " & conn.ConnectionString)
        Dim RS As New ADODB.Recordset
        BOSG.mdef.OpenRS(conn, RS)
        RS.Open("Insert into Customer (I, C, ShortN, TaxCode) values (1, 'KH02', N'Bình Minh', '0301234562')")

        Console.WriteLine("PreEval.validate(Customer, new KH01): """ & New EvalBaseTab.PreEval().validate(RS, "Customer", "", -1) & """")
        form("ShortN") = "Bình Minh"
        Console.WriteLine("PreEval.validate(Customer, new KH01 named Bình Minh): """ & New EvalBaseTab.PreEval().validate(RS, "Customer", "", -1) & """")
        RS.Open("Insert into T2011 (I, B, T, ET, waterID) values (1, 5, '401', 1, 100)")
        RS.Open("Insert into T2011 (I, B, T, ET, waterID, RefI) values (2, 6, 'CM1', 1, 100, 1)")
        Console.WriteLine("EvalTR.WaterEval(line 1 of sale batch 5): """ & SaveTR.EvalTR.WaterEval(RS, -1, 1001, "T2011", "401", "1", "Xăng RON 95", 1, "100", False, 1, JALBEZA.localsetting.SQLgetDate(), "", "5", 1, 2, 0) & """")
        BOSG.mdef.CloseDB(conn)
    End Sub

    Private Sub Writable(items As NameValueCollection)
        GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(items, False, Nothing)
    End Sub
End Module

' Test helper playing the ASP.NET host's part: the current request with its form items and a
' session, the app settings as web.config gives them, and a page's database on a new schema.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState

' Session, settings and the services' state are app-wide: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Host
    ''' <summary>A new request with the form items given as name, value pairs and a new session of a
    ''' user at station 1 ("CH01") of company "CC1" in year 2011.</summary>
    Function NewRequest(ParamArray form() As String) As HttpContext
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New HttpRequest("save.aspx", "http://localhost/bos/save.aspx", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim items As NameValueCollection = ctx.Request.Form
        Writable(items)
        For i As Integer = 0 To form.Length - 2 Step 2
            items(form(i)) = form(i + 1)
        Next
        HttpContext.Current = ctx
        ctx.Session("U_Login") = "an"
        ctx.Session("U_ID") = 7L
        ctx.Session("U_POS") = 1
        ctx.Session("U_POSNAME") = "CH01"
        ctx.Session("U_Company") = "CC1"
        ctx.Session("DBYEAR") = "2011"
        Setting("DBVIPS", "127.0.0.1")
        Setting("APPLOCATION", "POS")
        Return ctx
    End Function

    ''' <summary>Sets form items of the current request.</summary>
    Sub SetForm(ParamArray form() As String)
        For i As Integer = 0 To form.Length - 2 Step 2
            HttpContext.Current.Request.Form(form(i)) = form(i + 1)
        Next
    End Sub

    Sub Setting(key As String, value As String)
        Dim settings As NameValueCollection = ConfigurationManager.AppSettings
        Writable(settings)
        settings(key) = value
    End Sub

    ''' <summary>A new database behind a new schema, named by its encrypted C&lt;schema&gt; setting.</summary>
    Function NewSchema() As String
        Dim schema As String = "savetr_" & Guid.NewGuid().ToString("N")
        Setting("C" & schema, BosBase.BUtils.TBTEncrypt("Provider=SQLOledb;Server=10.0.0.154;Database=" & schema))
        Return schema
    End Function

    ''' <summary>The page's start: a request in a session of a new schema, its database opened by
    ''' mdef.OpenDB; then the given statements are run on it.</summary>
    Function OpenPage(form() As String, ParamArray rows() As String) As ADODB.Recordset
        Dim ctx As HttpContext = NewRequest(form)
        ctx.Session("U_Schema") = NewSchema()
        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDB(conn)
        Dim RS As New ADODB.Recordset
        BOSG.mdef.OpenRS(conn, RS)
        Insert(RS, rows)
        Return RS
    End Function

    Sub Insert(RS As ADODB.Recordset, ParamArray rows() As String)
        For Each sql As String In rows
            RS.Open(sql)
        Next
    End Sub

    ''' <summary>A packed date-time from "d/M/yyyy HH:mm".</summary>
    Function Ay(s As String) As Long
        Return JALBEZA.localsetting.DateTimeParse(s)
    End Function

    Private Sub Writable(items As NameValueCollection)
        GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(items, False, Nothing)
    End Sub
End Module

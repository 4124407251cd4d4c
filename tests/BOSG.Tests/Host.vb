' Test helper playing the ASP.NET host's part: the current request with its form items and
' session, the app settings as web.config gives them (set at run time: under Mono a request reads
' them through the web configuration), and a new stand-in database per page.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState

' The pages' app-wide tables (sessions, report cache, settings) are shared, as in one web application:
' tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Host
    ''' <summary>Makes the current request (form items as "a=1&amp;b=2") with a new session.</summary>
    Function NewRequest(Optional form As String = "", Optional query As String = "") As HttpContext
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New HttpRequest("page.aspx", "http://localhost/bos/page.aspx", query), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim items As NameValueCollection = ctx.Request.Form
        Writable(items)
        items.Add(HttpUtility.ParseQueryString(form))
        HttpContext.Current = ctx
        Setting("DBVIPS", "127.0.0.1")
        Setting("APPLOCATION", "POS")
        Setting("MAXWSOPEN", "2")
        Return ctx
    End Function

    Sub Setting(key As String, value As String)
        Dim settings As NameValueCollection = ConfigurationManager.AppSettings
        Writable(settings)
        settings(key) = value
    End Sub

    ''' <summary>A new database behind a new schema: its C&lt;schema&gt; setting holds the encrypted
    ''' connection string naming the database server's usual address, as web.config does.</summary>
    Function NewSchema(prefix As String) As String
        Dim schema As String = prefix & Guid.NewGuid().ToString("N")
        Setting("C" & schema, BosBase.BUtils.TBTEncrypt("Provider=SQLOledb;Server=10.0.0.154;Database=" & schema))
        Return schema
    End Function

    ''' <summary>The page's start: a request in a session of a new schema, its database opened by mdef.OpenDB.</summary>
    Function OpenPage(prefix As String, Optional form As String = "", Optional query As String = "") As ADODB.Recordset
        Dim ctx As HttpContext = NewRequest(form, query)
        ctx.Session("U_Schema") = NewSchema(prefix)
        Dim conn As ADODB.Connection = Nothing
        BOSG.mdef.OpenDB(conn)
        Dim RS As New ADODB.Recordset
        BOSG.mdef.OpenRS(conn, RS)
        Return RS
    End Function

    Private Sub Writable(items As NameValueCollection)
        GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(items, False, Nothing)
    End Sub
End Module

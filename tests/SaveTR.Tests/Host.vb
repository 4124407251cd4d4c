' The sale page's part of the host (tests/BOSG.Tests/Host.vb plays the rest): a request in the session
' of a user at station 1 ("CH01") of company "CC1" in year 2011, and the page's database on a new schema.
Imports System.Web

Friend Module SaleHost
    ''' <summary>A new request with the form items given as name, value pairs and a new session of a
    ''' user at station 1 ("CH01") of company "CC1" in year 2011.</summary>
    Function SaleRequest(ParamArray form() As String) As HttpContext
        Dim ctx As HttpContext = NewRequest()
        SetForm(form)
        ctx.Session("U_Login") = "an"
        ctx.Session("U_ID") = 7L
        ctx.Session("U_POS") = 1
        ctx.Session("U_POSNAME") = "CH01"
        ctx.Session("U_Company") = "CC1"
        ctx.Session("DBYEAR") = "2011"
        Return ctx
    End Function

    ''' <summary>Sets form items of the current request.</summary>
    Sub SetForm(ParamArray form() As String)
        For i As Integer = 0 To form.Length - 2 Step 2
            HttpContext.Current.Request.Form(form(i)) = form(i + 1)
        Next
    End Sub

    ''' <summary>The page's start: a sale request in a session of a new schema, its database opened by
    ''' mdef.OpenDB; then the given statements are run on it.</summary>
    Function OpenSalePage(form() As String, ParamArray rows() As String) As ADODB.Recordset
        Dim ctx As HttpContext = SaleRequest(form)
        ctx.Session("U_Schema") = NewSchema("savetr_")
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
End Module

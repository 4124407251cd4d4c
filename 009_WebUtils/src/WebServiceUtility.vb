' Sends one HTTP request through HttpWebRequest and returns the response body as text.
' WebServiceRequest puts Data in the query string for GET and DELETE and in the body for POST, PUT
' and DELETE, adds optional Authorization and extra headers, then reads the reply. An HTTP error
' reply whose body is a JSON object or array is returned like a success. Any other error reply
' becomes a WebException carrying the status code, its name from GetStatusDescription and the
' escaped body.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module WebServiceUtility

#Region " Enums "

    'Summary: The type of web request method use on WebServiceRequest function
    Public Enum WebRequestMethods
        ''' <summary>
        ''' Member names become the HTTP verb through ToString; the brackets only escape keywords.
        ''' </summary>
        POST
        [GET]
        PUT
        [DELETE]
    End Enum

    'Summary: The type of authentication scheme use on WebServiceRequest function
    Public Enum AuthenticationSchemes
        ''' <summary>
        ''' Names are sent verbatim as the Authorization scheme: Bearer with credentials abc gives
        ''' "Bearer abc".
        ''' </summary>
        Basic
        Bearer
        Oauth
        Digest
        None
        Username
        Token
    End Enum


#End Region

    ''' <summary>
    ''' Data must already be a query string such as "b=2" for GET, or body text matching ContentType
    ''' for POST and PUT. It must not be Nothing for POST, PUT or DELETE, where it is turned into
    ''' bytes.
    ''' </summary>
    Public Function WebServiceRequest(ByVal Method As WebRequestMethods, ByVal URL As String, ByVal Data As String, Optional ByVal AuthenticationScheme As AuthenticationSchemes = AuthenticationSchemes.Basic, Optional ByVal AuthenticationCredentials As String = "", Optional ByVal ContentType As String = "", Optional ByVal Timeout As Integer = 60000, Optional ByVal Headers As Dictionary(Of String, String) = Nothing) As String

        Dim Response As String = String.Empty

        Try

            If Not String.IsNullOrEmpty(URL) Then
                Dim UriBuilder As New UriBuilder(URL)

                If Method = WebRequestMethods.GET OrElse Method = WebRequestMethods.DELETE Then
                    If UriBuilder.Query <> "" AndAlso UriBuilder.Query.Length > 1 AndAlso Not String.IsNullOrEmpty(Data) Then
                        UriBuilder.Query = UriBuilder.Query.Substring(1) & "&" & Data
                    ElseIf Not String.IsNullOrEmpty(Data) Then
                        UriBuilder.Query = Data
                    End If

                Else
                    ' For POST and PUT any query in URL is dropped, so their parameters must
                    ' travel in Data.
                    UriBuilder.Query = Nothing
                End If

                Dim WebRequest As HttpWebRequest = WebRequest.Create(UriBuilder.Uri.AbsoluteUri)

                If WebRequest IsNot Nothing Then
                    WebRequest.Method = Method.ToString
                    WebRequest.Timeout = Timeout
                    WebRequest.KeepAlive = True

                    If Not String.IsNullOrEmpty(ContentType) Then
                        WebRequest.ContentType = ContentType
                    End If

                    If Not String.IsNullOrEmpty(AuthenticationCredentials) Then
                        ' Credentials are sent as given, with no encoding added; empty credentials
                        ' mean no Authorization header, whatever the scheme.
                        WebRequest.Headers.Add("Authorization", String.Format("{0} {1}", AuthenticationScheme.ToString, AuthenticationCredentials))
                    End If

                    If Headers IsNot Nothing Then

                        For Each key In Headers.Keys
                            ' Headers.Add throws for headers that HttpWebRequest sets through
                            ' properties, such as Content-Type, so those must use the parameters.
                            WebRequest.Headers.Add(key, Headers(key))
                        Next
                    End If

                    ' DELETE is in both branches, so its Data goes in the query and also in the
                    ' body.
                    If Method = WebRequestMethods.POST OrElse Method = WebRequestMethods.PUT OrElse Method = WebRequestMethods.DELETE Then
                        Dim Buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(Data)
                        ' ContentLength counts UTF-8 bytes: "é" is one character but two bytes.
                        WebRequest.ContentLength = Buffer.Length

                        Dim RequestStream As Stream = WebRequest.GetRequestStream
                        RequestStream.Write(Buffer, 0, Buffer.Length)
                        RequestStream.Close()
                    End If

                    ' GetResponse throws WebException for 4xx and 5xx replies, which arrive below
                    ' with status ProtocolError.
                    Using TheResponse As WebResponse = WebRequest.GetResponse
                        Dim ResponseStream As IO.Stream = TheResponse.GetResponseStream

                        If ResponseStream IsNot Nothing Then
                            Dim ResponseStreamReader As New StreamReader(ResponseStream)
                            Response = ResponseStreamReader.ReadToEnd
                            ResponseStreamReader.Close()
                            ResponseStream.Close()
                        End If
                    End Using
                End If

            Else
                Throw New Exception("URL is null.")

            End If

        Catch wex As WebException
            ' Only ProtocolError has a server reply with a body; timeouts and connection failures
            ' are rethrown unchanged.
            If wex.Status = WebExceptionStatus.ProtocolError Then
                Dim WebResponse As HttpWebResponse = wex.Response

                Try
                    Dim StreamResponse As IO.Stream = WebResponse.GetResponseStream

                    If StreamResponse IsNot Nothing Then
                        Dim ResponseStreamReader As New StreamReader(StreamResponse)
                        Response = ResponseStreamReader.ReadToEnd
                        ResponseStreamReader.Close()
                        StreamResponse.Close()
                    End If

                    ' IsValidJson trims Response in place; a JSON error body is then returned
                    ' normally, so callers must read its content to tell it from success.
                    If Not IsValidJson(Response) Then
                        Response = System.Uri.EscapeDataString(Response)
                        ' This exception only sends control to the Catch below, which builds the
                        ' real error.
                        Throw New Exception()
                    End If

                Catch ex As Exception
                    ' A 404 with body "oops" gives "WebException! Statuscode: 404, Description:
                    ' Not Found, Error Response: oops"; the sibling Catch clauses of the outer Try
                    ' do not catch it.
                    Throw New WebException(String.Format("WebException! Statuscode: {0}, Description: {1}, Error Response: {2}", CInt(WebResponse.StatusCode), GetStatusDescription(CInt(WebResponse.StatusCode)), Response))
                End Try

            Else
                Throw wex

            End If

        Catch ex As Exception
            ' Everything else, including the empty-URL exception, goes on to the caller.
            Throw ex

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Maps a status code to its reason phrase; unlisted codes such as 306 give "Status Code Not
    ''' Defined".
    ''' </summary>
    Private Function GetStatusDescription(ByVal StatusCode As Integer) As String

        Select Case StatusCode
            Case 100
                Return "Continue"
            Case 101
                Return "Switching Protocols"
            Case 102
                Return "Processing"
            Case 200
                Return "OK"
            Case 201
                Return "Created"
            Case 202
                Return "Accepted"
            Case 203
                Return "Non-authoritative Information"
            Case 204
                Return "No Content"
            Case 205
                Return "Reset Content"
            Case 206
                Return "Partial Content"
            Case 207
                Return "Multi-Status"
            Case 208
                Return "Already Reported"
            Case 226
                Return "IM Used"
            Case 300
                Return "Multiple Choices"
            Case 301
                Return "Moved Permanently"
            Case 302
                Return "Found"
            Case 303
                Return "See Other"
            Case 304
                Return "Not Modified"
            Case 305
                Return "Use Proxy"
            Case 307
                Return "Temporary Redirect"
            Case 308
                Return "Permanent Redirect"
            Case 400
                Return "Bad Request"
            Case 401
                Return "Unauthorized"
            Case 402
                Return "Payment Required"
            Case 403
                Return "Forbidden"
            Case 404
                Return "Not Found"
            Case 405
                Return "Method Not Allowed"
            Case 406
                Return "Not Acceptable"
            Case 407
                Return "Proxy Authentication Required"
            Case 408
                Return "Request Timeout"
            Case 409
                Return "Conflict"
            Case 410
                Return "Gone"
            Case 411
                Return "Length Required"
            Case 412
                Return "Precondition Failed"
            Case 413
                Return "Payload Too Large"
            Case 414
                Return "Request-URI Too Long"
            Case 415
                Return "Unsupported Media Type"
            Case 416
                Return "Requested Range Not Satisfiable"
            Case 417
                Return "Expectation Failed"
            Case 418
                Return "I'm a teapot"
            Case 421
                Return "Misdirected Request"
            Case 422
                Return "Unprocessable Entity"
            Case 423
                Return "Locked"
            Case 424
                Return "Failed Dependency"
            Case 426
                Return "Upgrade Required"
            Case 428
                Return "Precondition Required"
            Case 429
                Return "Too Many Requests"
            Case 431
                Return "Request Header Fields Too Large"
            Case 444
                Return "Connection Closed Without Response"
            Case 451
                Return "Unavailable For Legal Reasons"
            Case 499
                Return "Client Closed Request"
            Case 500
                Return "Internal Server Error"
            Case 501
                Return "Not Implemented"
            Case 502
                Return "Bad Gateway"
            Case 503
                Return "Service Unavailable"
            Case 504
                Return "Gateway Timeout"
            Case 505
                Return "HTTP Version Not Supported"
            Case 506
                Return "Variant Also Negotiates"
            Case 507
                Return "Insufficient Storage"
            Case 508
                Return "Loop Detected"
            Case 510
                Return "Not Extended"
            Case 511
                Return "Network Authentication Required"
            Case 599
                Return "Network Connect Timeout Error"
            Case Else
                Return "Status Code Not Defined"
        End Select

    End Function

    ''' <summary>
    ''' Accepts only text that JToken.Parse can read and that starts and ends with matching braces
    ''' or brackets, so a bare scalar such as 42 is rejected. Str is ByRef, so the caller's string
    ''' stays trimmed.
    ''' </summary>
    Private Function IsValidJson(ByRef Str As String) As Boolean

        Str = Str.Trim

        ' The bracket test runs first, so most non-JSON bodies skip the exception-driven parse.
        If (Str.StartsWith("{") AndAlso Str.EndsWith("}")) OrElse (Str.StartsWith("[") AndAlso Str.EndsWith("]")) Then
            Try

                JToken.Parse(Str)
                Return True

            Catch
            End Try
        End If

        Return False

    End Function

End Module

' Sends one HTTP request with HttpWebRequest and returns the response body as a string. GET and
' DELETE carry Data in the query string, POST and PUT send it as a UTF-8 body, and an
' Authorization header is added only when credentials are given. When the server answers with an
' error status, a JSON body is returned like a normal result; any other body is percent-escaped
' and thrown in a WebException whose message includes the code and its text from
' GetStatusDescription.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module WebServiceUtility

	Public Enum WebRequestMethods
		''' <summary>
		''' Member names are sent verbatim as the HTTP method through ToString; the brackets only
		''' escape the VB keyword.
		''' </summary>
		POST
		[GET]
		PUT
		DELETE
	End Enum

	Public Enum AuthenticationSchemes
		''' <summary>
		''' The member name becomes the first word of the Authorization header.
		''' </summary>
		Basic
		Bearer
		Oauth
		Digest
		None
	End Enum

	'method: WebRequestMethods.POST or WebReqestMethods.GET
	'url: string
	'data: must be 'queryString' for GET, may be json or anything else for POST ContentType
	'contentType: must be empty for GET, "application/json" for sending json data in POST
	Public Function WebServiceRequest(Method As WebRequestMethods, URL As String, Data As String, Optional AuthenticationScheme As AuthenticationSchemes = AuthenticationSchemes.Basic, Optional AuthenticationCredentials As String = "", Optional ContentType As String = "", Optional Timeout As Int32 = 60000) As String
		' Stays empty when the response has no stream.
		Dim Result As String = String.Empty
		Try
			If Not String.IsNullOrEmpty(URL) Then
				Dim builder As New UriBuilder(URL)
				If Method = WebRequestMethods.GET OrElse Method = WebRequestMethods.DELETE Then
					If Not String.IsNullOrEmpty(Data) Then
						If Not builder.Query = "" AndAlso builder.Query.Length > 1 Then builder.Query = builder.Query.Substring(1) & "&" & Data Else builder.Query = Data
					End If
				Else
					' For POST and PUT any query string already in URL is dropped.
					builder.Query = Nothing
				End If
				Dim request As Net.HttpWebRequest = Net.WebRequest.Create(builder.Uri.AbsoluteUri)
				If request IsNot Nothing Then
					request.Method = Method.ToString()
					request.Timeout = Timeout
					request.KeepAlive = True
					If Not String.IsNullOrEmpty(ContentType) Then request.ContentType = ContentType
					' The header is the enum name, a space and the credentials, e.g. Bearer with
					' "abc" gives "Bearer abc".
					If Not String.IsNullOrEmpty(AuthenticationCredentials) Then request.Headers.Add("Authorization", String.Format("{0} {1}", AuthenticationScheme.ToString(), AuthenticationCredentials))
					If Method = WebRequestMethods.POST OrElse Method = WebRequestMethods.PUT Then
						' Data must not be Nothing here, since Encoding.GetBytes throws on a null
						' string.
						Dim bts As Byte() = Text.Encoding.UTF8.GetBytes(Data)
						request.ContentLength = bts.Length
						Dim requestStream As IO.Stream = request.GetRequestStream()
						requestStream.Write(bts, 0, bts.Length)
						requestStream.Close()
					End If
					Using response As Net.WebResponse = request.GetResponse()
						Dim responseStream As IO.Stream = response.GetResponseStream()
						If responseStream IsNot Nothing Then
							Dim streamReader As New IO.StreamReader(responseStream)
							Result = streamReader.ReadToEnd()
							streamReader.Close()
							responseStream.Close()
						End If
					End Using
				End If
			Else
				Throw New Exception("URL is null.")
			End If
		Catch WebException As Net.WebException
			' ProtocolError means the server replied with a status code, so its body is read from
			' the exception's response.
			If WebException.Status = Net.WebExceptionStatus.ProtocolError Then
				Dim res As Net.HttpWebResponse = WebException.Response
				Try
					Dim responseStream As IO.Stream = res.GetResponseStream()
					If responseStream IsNot Nothing Then
						Dim streamReader As New IO.StreamReader(responseStream)
						Result = streamReader.ReadToEnd()
						streamReader.Close()
						responseStream.Close()
					End If
					' IsValidJson trims Result through ByRef; a non-JSON body is escaped and the
					' bare Throw falls into the Catch below, which wraps it.
					If Not IsValidJson(Result) Then
						Result = Uri.EscapeDataString(Result)
						Throw New Exception()
					End If
					Return Result
				Catch
					' Also reached when reading the error body fails, then with whatever Result
					' held; e.g. 404 with a plain-text body gives "Statuscode: 404, Description:
					' Not Found, Error Response:" followed by the escaped text.
					Throw New Net.WebException(String.Format("WebException! Statuscode: {0}, Description: {1}, Error Response: {2}", CInt(res.StatusCode), GetStatusDescription(CInt(res.StatusCode)), Result))
				End Try
			Else
				' Timeouts, connection and name-resolution failures carry no response and are
				' rethrown unchanged.
				Throw WebException
			End If
		Catch ex As Exception
			Throw ex
		End Try
		Return Result
	End Function

	Private Function GetStatusDescription(StatusCode As Int32) As String
		Select Case StatusCode
			Case 100 : Return "Continue"
			Case 101 : Return "Switching Protocols"
			Case 102 : Return "Processing"
			Case 200 : Return "OK"
			Case 201 : Return "Created"
			Case 202 : Return "Accepted"
			Case 203 : Return "Non-authoritative Information"
			Case 204 : Return "No Content"
			Case 205 : Return "Reset Content"
			Case 206 : Return "Partial Content"
			Case 207 : Return "Multi-Status"
			Case 208 : Return "Already Reported"
			Case 226 : Return "IM Used"
			Case 300 : Return "Multiple Choices"
			Case 301 : Return "Moved Permanently"
			Case 302 : Return "Found"
			Case 303 : Return "See Other"
			Case 304 : Return "Not Modified"
			Case 305 : Return "Use Proxy"
			Case 307 : Return "Temporary Redirect"
			Case 308 : Return "Permanent Redirect"
			Case 400 : Return "Bad Request"
			Case 401 : Return "Unauthorized"
			Case 402 : Return "Payment Required"
			Case 403 : Return "Forbidden"
			Case 404 : Return "Not Found"
			Case 405 : Return "Method Not Allowed"
			Case 406 : Return "Not Acceptable"
			Case 407 : Return "Proxy Authentication Required"
			Case 408 : Return "Request Timeout"
			Case 409 : Return "Conflict"
			Case 410 : Return "Gone"
			Case 411 : Return "Length Required"
			Case 412 : Return "Precondition Failed"
			Case 413 : Return "Payload Too Large"
			Case 414 : Return "Request-URI Too Long"
			Case 415 : Return "Unsupported Media Type"
			Case 416 : Return "Requested Range Not Satisfiable"
			Case 417 : Return "Expectation Failed"
			Case 418 : Return "I'm a teapot"
			Case 421 : Return "Misdirected Request"
			Case 422 : Return "Unprocessable Entity"
			Case 423 : Return "Locked"
			Case 424 : Return "Failed Dependency"
			Case 426 : Return "Upgrade Required"
			Case 428 : Return "Precondition Required"
			Case 429 : Return "Too Many Requests"
			Case 431 : Return "Request Header Fields Too Large"
			Case 444 : Return "Connection Closed Without Response"
			Case 451 : Return "Unavailable For Legal Reasons"
			Case 499 : Return "Client Closed Request"
			Case 500 : Return "Internal Server Error"
			Case 501 : Return "Not Implemented"
			Case 502 : Return "Bad Gateway"
			Case 503 : Return "Service Unavailable"
			Case 504 : Return "Gateway Timeout"
			Case 505 : Return "HTTP Version Not Supported"
			Case 506 : Return "Variant Also Negotiates"
			Case 507 : Return "Insufficient Storage"
			Case 508 : Return "Loop Detected"
			Case 510 : Return "Not Extended"
			Case 511 : Return "Network Authentication Required"
			Case 599 : Return "Network Connect Timeout Error"
			' Codes not listed, such as 306, get this generic text.
			Case Else : Return "Status Code Not Defined"
		End Select
	End Function

	Public Function IsValidJson(ByRef Str As String) As Boolean
		' Because Str is ByRef, the caller's string is left trimmed.
		Str = Str.Trim()
		' The bracket check rejects bare scalars such as 42 or "x" before parsing, so only objects
		' and arrays count, and malformed ones fail in JToken.Parse.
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

' Signs and checks JSON objects with a SHA-256 checksum stored as one of their own properties.
' GenerateChecksum joins the other property values in order, appends a secret, hashes the result
' and adds the digest last. CompareChecksum recomputes the digest on the same object and compares
' it with the stored one. Both sides must use the same separator, pruning and property order.
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports System.Web
Public Module SecurityUtility

    Public Sub GenerateChecksum(ByRef obj As JObject _
                                , ByRef propName As String _
                                , ByRef secretKey As String _
                                , Optional separator As String = "|" _
                                , Optional lowerCase As Boolean = True _
                                , Optional removeEmptyProperty As Boolean = False _
                                , Optional debugMode As Boolean = False)

        Dim sb As String = ""

        ' The old digest is dropped first so it never becomes part of its own input.
        If obj.ContainsKey(propName) Then
            obj.Property(propName).Remove()
        End If

        If removeEmptyProperty Then
            ' obj is ByRef, so the caller's variable now refers to the pruned copy.
            obj = RemoveEmptyChildren(obj)
        End If

        For Each value In obj.PropertyValues
            ' Strings go in raw and other values as compact JSON; for {"a":"x","b":1} with key "k"
            ' this builds "x|1|", which becomes "x|1|k" below, or "x|1" without a key.
            sb &= (If(value.Type = JTokenType.String, value.ToString, value.ToString(Newtonsoft.Json.Formatting.None))) & separator
        Next

        If String.IsNullOrEmpty(secretKey) Then
            sb = sb.Substring(0, Math.Max(0, sb.Length - separator.Length))
        Else
            sb &= secretKey
        End If

        ' Writes the unhashed input, secret included, to the current HTTP response, so it needs a
        ' live request.
        If debugMode Then
            HttpContext.Current.Response.Write(sb)
        End If

        Dim generatedChecksum As String = GenerateSHA256String(sb)

        obj.Add(propName, If(lowerCase, generatedChecksum.ToLower, generatedChecksum))

    End Sub

    ''' <summary>
    ''' Returns new containers without nulls or null-valued strings at any depth; containers that
    ''' are already empty stay, so {"a":null,"b":{"c":null}} becomes {"b":{}}.
    ''' </summary>
    Public Function RemoveEmptyChildren(token As JToken) As JToken

        If token.Type = JTokenType.Object Then

            Dim copy As New JObject()

            For Each prop As JProperty In token.Children(Of JProperty)()

                Dim child As JToken = prop.Value

                If child.HasValues Then
                    child = RemoveEmptyChildren(child)
                End If

                If Not IsEmpty(child) Then
                    copy.Add(prop.Name, child)
                End If
            Next

            Return copy

        ElseIf token.Type = JTokenType.Array Then

            Dim copy As New JArray()

            For Each item As JToken In token.Children()

                Dim child As JToken = item

                If child.HasValues Then
                    child = RemoveEmptyChildren(child)
                End If

                If Not IsEmpty(child) Then
                    copy.Add(child)
                End If
            Next

            Return copy

        End If

        Return token

    End Function


    Public Function IsEmpty(token As JToken) As Boolean

        Return (token.Type = JTokenType.Null) OrElse (token.Type = JTokenType.String AndAlso (TryCast(token, JValue)).Value Is Nothing)

    End Function

    Public Function CompareChecksum(ByRef obj As JObject _
                                    , ByRef propName As String _
                                    , ByRef secretKey As String _
                                    , Optional separator As String = "|" _
                                    , Optional removeEmptyProperty As Boolean = False) As Boolean

        If Not obj.ContainsKey(propName) Then
            Return False
        End If

        Dim digest As String = CType(obj.Property(propName).Value, String)

        ' This call overwrites the stored digest, which is why it was saved above and is written
        ' back below.
        GenerateChecksum(obj, propName, secretKey, separator, True, removeEmptyProperty, False)

        Dim generatedChecksum As String = CType(obj.Property(propName).Value, String)

        ' The property keeps its original value but now sits last in the object.
        obj.Property(propName).Value = digest

        Return digest IsNot Nothing AndAlso generatedChecksum.ToLower.Equals(digest.ToLower)

    End Function

    ''' <summary>
    ''' Gives 64 uppercase hex characters, two per byte of the SHA-256 hash of the UTF-8 input.
    ''' </summary>
    Public Function GenerateSHA256String(ByVal inputString As String) As String

        Dim sha256 As SHA256 = SHA256.Create()

        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(inputString)

        Dim hash As Byte() = sha256.ComputeHash(bytes)

        Dim stringBuilder As New System.Text.StringBuilder()

        For i As Integer = 0 To hash.Length - 1
            stringBuilder.Append(hash(i).ToString("X2"))
        Next

        Return stringBuilder.ToString()

    End Function

End Module

Imports System.Net
Imports Newtonsoft.Json.Linq
Imports WebUtility
Imports Xunit

<Collection("Services stand-in")>
Public Class SecurityTests
    Private Shared Function Sha(s As String) As String
        Return String.Concat(System.Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(s)).Select(Function(b) b.ToString("x2")))
    End Function

    <Fact>
    Public Sub ChecksumHashesTheValuesInPropertyOrder()
        ' The checksum property comes first and holds a stale value. The expected digest at the
        ' next assertion does not include it, so its old value plays no part in the hash.
        Dim obj As JObject = JObject.Parse("{""checkSum"":""old"",""a"":""x"",""b"":1,""c"":{""d"":true}}")
        SecurityUtility.GenerateChecksum(obj, "checkSum", "k")
        ' With the three-argument call, the hashed text is each other value joined by "|" in
        ' property order. The nested object goes in as compact JSON and the key is appended last.
        ' The digest is compared in lowercase hex.
        Assert.Equal(Sha("x|1|{""d"":true}|k"), CStr(obj("checkSum")))
        ' Generating the checksum also moves its property to the end of the object.
        Assert.Equal("checkSum", obj.Properties().Last().Name)
        ' With an empty key, no trailing key segment is expected. The custom separator is used
        ' verbatim, spaces included. With the last argument False, the assertion expects uppercase
        ' hex.
        SecurityUtility.GenerateChecksum(obj, "checkSum", "", " | ", False)
        Assert.Equal(Sha("x | 1 | {""d"":true}").ToUpper(), CStr(obj("checkSum")))
    End Sub

    <Fact>
    Public Sub CompareChecksumAcceptsOnlyTheUnchangedObject()
        Dim obj As JObject = JObject.Parse("{""a"":""x"",""b"":1}")
        SecurityUtility.GenerateChecksum(obj, "sig", "k")
        ' CompareChecksum recomputes the digest from the current values and key. It is True only
        ' when the stored value matches.
        Assert.True(SecurityUtility.CompareChecksum(obj, "sig", "k"))
        Assert.False(SecurityUtility.CompareChecksum(obj, "sig", "other"))
        obj("b") = 2
        ' Changing one value after signing makes the stored digest stale.
        Assert.False(SecurityUtility.CompareChecksum(obj, "sig", "k"))
        ' An object with no checksum property at all is rejected rather than raising.
        Assert.False(SecurityUtility.CompareChecksum(JObject.Parse("{""a"":""x""}"), "sig", "k"))
    End Sub

    <Fact>
    Public Sub RsaEncodesWithThePemPublicKeyAndThePrivateKeyDecodes()
        ' Each character is two bytes in UTF-8, so the round trip covers 300 bytes of non-ASCII
        ' text.
        Dim text As String = New String("é"c, 150)
        Dim encoded As String = New RSA(Keys(0), WebUtils.RSA_PEM.PEM_TYPE.PUBLIC).Encode(text)
        Assert.Equal(text, New RSA(Keys(1), WebUtils.RSA_PEM.PEM_TYPE.RSA_PRIVATE_KEY).DecodeOrNull(encoded))
    End Sub

    <Fact>
    Public Sub ErrorBodiesComeBackWhenJsonAndAreThrownOtherwise()
        ' A token the app never issued: its 401 JSON answer is the result.
        Dim answer As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, BaseUrl & "/app/notify/payment", "{}", WebServiceUtility.AuthenticationSchemes.Bearer, "nope", "application/json")
        Assert.Equal("401", CStr(JObject.Parse(answer)("statusCode")))
        ' A 404 whose body is not JSON is thrown instead of returned. The message carries the
        ' status, the description and the body URL-encoded, so "No route" appears as "No%20route".
        Dim ex = Assert.Throws(Of WebException)(Function() WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, BaseUrl & "/app/none", "{}"))
        Assert.StartsWith("WebException! Statuscode: 404, Description: Not Found, Error Response: No%20route", ex.Message)
    End Sub
End Class

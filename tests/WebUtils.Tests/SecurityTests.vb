Imports System.Net
Imports Newtonsoft.Json.Linq
Imports WebUtils
Imports Xunit

Public Class SecurityTests
    Private Shared Function Sha(s As String) As String
        ' Unlike the helper in the other suite, this renders uppercase hex, so uppercase is the
        ' baseline and lowercase must be asked for.
        Return String.Concat(System.Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(s)).Select(Function(b) b.ToString("X2")))
    End Function

    <Fact>
    Public Sub ChecksumHashesTheValuesInPropertyOrder()
        ' The null property "n" is kept here and enters the joined text as "null".
        Dim obj As JObject = JObject.Parse("{""checkSum"":""old"",""a"":""x"",""b"":1,""n"":null,""c"":{""d"":true}}")
        ' Passing False keeps the default uppercase output that the helper produces.
        SecurityUtility.GenerateChecksum(obj, "checkSum", "k", "|", False)
        Assert.Equal(Sha("x|1|null|{""d"":true}|k"), CStr(obj("checkSum")))
        Assert.Equal("checkSum", obj.Properties().Last().Name)
        ' With True, the assertion expects lowercase hex. removeEmptyProperty drops "n" from the
        ' hashed text and also deletes it from the object itself, as the final assertion checks.
        SecurityUtility.GenerateChecksum(obj, "checkSum", "", " | ", True, removeEmptyProperty:=True)
        Assert.Equal(Sha("x | 1 | {""d"":true}").ToLower(), CStr(obj("checkSum")))
        Assert.Null(obj.Property("n"))
    End Sub

    <Fact>
    Public Sub CompareChecksumAcceptsOnlyTheUnchangedObject()
        Dim obj As JObject = JObject.Parse("{""a"":""x"",""b"":1}")
        SecurityUtility.GenerateChecksum(obj, "sig", "k")
        Assert.True(SecurityUtility.CompareChecksum(obj, "sig", "k"))
        Assert.False(SecurityUtility.CompareChecksum(obj, "sig", "other"))
        obj("b") = 2
        Assert.False(SecurityUtility.CompareChecksum(obj, "sig", "k"))
        Assert.False(SecurityUtility.CompareChecksum(JObject.Parse("{""a"":""x""}"), "sig", "k"))
    End Sub

    <Fact>
    Public Sub RsaEncodesWithThePemPublicKeyAndThePrivateKeyDecodes()
        Dim text As String = New String("é"c, 150)
        ' The one-argument form takes a PEM public key; a PKCS#1 public key reads as well.
        Dim encoded As String = New RSA(Keys(0)).Encode(text)
        ' The private key from the same pair decodes what the public key encoded, which proves the
        ' two keys match.
        Assert.Equal(text, New RSA(Keys(1), RSA_PEM.PEM_TYPE.PRIVATE).DecodeOrNull(encoded))
        ' A 1024-bit SubjectPublicKeyInfo holds the PKCS#1 key after its first 22 bytes.
        Dim spki As Byte() = Convert.FromBase64String(String.Concat(Keys(0).Split(ChrW(10)).Where(Function(l) Not l.StartsWith("-"))))
        ' The remaining bytes are rewrapped under the PKCS#1 "RSA PUBLIC KEY" armor, so the
        ' RSA_PUBLIC_KEY reading path can be tested.
        Dim pkcs1 As String = "-----BEGIN RSA PUBLIC KEY-----" & vbLf & Convert.ToBase64String(spki.Skip(22).ToArray()) & vbLf & "-----END RSA PUBLIC KEY-----"
        encoded = New RSA(pkcs1, RSA_PEM.PEM_TYPE.RSA_PUBLIC_KEY).Encode("pkcs1")
        Assert.Equal("pkcs1", New RSA(Keys(1), RSA_PEM.PEM_TYPE.PRIVATE).DecodeOrNull(encoded))
    End Sub

    <Fact>
    Public Sub SchemeNamesTheAuthorizationAndErrorBodiesComeBackWhenJson()
        ' The login uses no authentication scheme and returns JSON whose data.accessToken is the
        ' token used below.
        Dim login As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, BaseUrl & "/plxid/token", "{""username"":""u"",""password"":""p""}", WebServiceUtility.AuthenticationSchemes.None, "", "application/json")
        Dim token As String = CStr(JObject.Parse(login)("data")("accessToken"))
        Dim payment As String = "{""britetorId"":""nobody"",""moneyAmount"":1}"
        ' Under the Token scheme the token is accepted. The unknown britetorId then yields a JSON
        ' error message, which is returned rather than thrown.
        Dim answer As String = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, BaseUrl & "/plxid/payment", payment, WebServiceUtility.AuthenticationSchemes.Token, token, "application/json")
        Assert.Equal("britetorId nobody not found", CStr(JObject.Parse(answer)("message")))
        ' Under another scheme the token is refused: the 401 JSON answer is the result.
        answer = WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, BaseUrl & "/plxid/payment", payment, WebServiceUtility.AuthenticationSchemes.Bearer, token, "application/json")
        Assert.Equal("401", CStr(JObject.Parse(answer)("statusCode")))
        ' A non-JSON 404 body is still thrown, with the body URL-encoded in the message.
        Dim ex = Assert.Throws(Of WebException)(Function() WebServiceUtility.WebServiceRequest(WebServiceUtility.WebRequestMethods.POST, BaseUrl & "/plxid/none", "{}"))
        Assert.StartsWith("WebException! Statuscode: 404, Description: Not Found, Error Response: No%20route", ex.Message)
    End Sub
End Class

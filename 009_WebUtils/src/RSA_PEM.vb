Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' An RSA key taken from PEM text or from a provider. .NET Framework has no PEM import, so the
''' DER is read here: SubjectPublicKeyInfo ("PUBLIC KEY"), PKCS#1 ("RSA PUBLIC KEY",
''' "RSA PRIVATE KEY") and PKCS#8 ("PRIVATE KEY"). The kind is read from the data; the PEM_TYPE
''' names are the ones the callers pass.
''' </summary>
Public Class RSA_PEM

    Public Enum PEM_TYPE
        [PUBLIC]
        PUBLIC_KEY
        RSA_PUBLIC_KEY
        [PRIVATE]
        RSA_PRIVATE_KEY
    End Enum

    Private ReadOnly key As RSAParameters

    Public Sub New(rsa As RSACryptoServiceProvider, convertToPublic As Boolean)
        key = rsa.ExportParameters(Not (rsa.PublicOnly OrElse convertToPublic))
    End Sub

    Private Sub New(key As RSAParameters)
        Me.key = key
    End Sub

    Public Shared Function FromPEM(pem As String, type As PEM_TYPE) As RSA_PEM
        Dim der As Byte() = Convert.FromBase64String(Regex.Replace(pem, "-----[^-]*-----|\s", ""))
        Return New RSA_PEM(ReadKey(der, 0))
    End Function

    Public Function GetRSA() As RSACryptoServiceProvider
        Dim rsa As New RSACryptoServiceProvider()
        rsa.ImportParameters(key)
        Return rsa
    End Function

    ''' <summary>
    ''' Reads the SEQUENCE at pos: its INTEGERs are the key (n, e for a public key; version, n, e,
    ''' d, p, q, dp, dq, qi for a private one); a BIT STRING (SubjectPublicKeyInfo) or OCTET STRING
    ''' (PKCS#8) holds the PKCS#1 key; other members (the algorithm) are skipped.
    ''' </summary>
    Private Shared Function ReadKey(der As Byte(), pos As Integer) As RSAParameters
        Dim endPos As Integer = ReadHeader(der, pos, &H30) + pos
        Dim ints As New List(Of Byte())
        While pos < endPos
            Dim tag As Byte = der(pos)
            Dim length As Integer = ReadHeader(der, pos, tag)
            Select Case tag
                Case &H2
                    Dim skip As Integer = If(length > 1 AndAlso der(pos) = 0, 1, 0)
                    Dim value(length - skip - 1) As Byte
                    Array.Copy(der, pos + skip, value, 0, value.Length)
                    ints.Add(value)
                Case &H3
                    Return ReadKey(der, pos + 1)
                Case &H4
                    Return ReadKey(der, pos)
            End Select
            pos += length
        End While

        Dim p As New RSAParameters
        If ints.Count = 2 Then
            p.Modulus = ints(0) : p.Exponent = ints(1)
        ElseIf ints.Count >= 9 Then
            Dim n As Integer = ints(1).Length, half As Integer = (n + 1) \ 2
            p.Modulus = ints(1) : p.Exponent = ints(2) : p.D = Pad(ints(3), n)
            p.P = Pad(ints(4), half) : p.Q = Pad(ints(5), half) : p.DP = Pad(ints(6), half)
            p.DQ = Pad(ints(7), half) : p.InverseQ = Pad(ints(8), half)
        Else
            Throw New CryptographicException("Not an RSA key")
        End If
        Return p
    End Function

    ''' <summary>Reads a tag and its length at pos, leaving pos on the content.</summary>
    Private Shared Function ReadHeader(der As Byte(), ByRef pos As Integer, tag As Byte) As Integer
        If der(pos) <> tag Then Throw New CryptographicException("Unexpected DER tag " & der(pos))
        Dim length As Integer = der(pos + 1)
        pos += 2
        If length > &H80 Then
            Dim count As Integer = length And &H7F
            length = 0
            For i As Integer = 1 To count
                length = (length << 8) Or der(pos)
                pos += 1
            Next
        End If
        Return length
    End Function

    ''' <summary>CryptoAPI wants the private numbers at their full length.</summary>
    Private Shared Function Pad(value As Byte(), length As Integer) As Byte()
        If value.Length >= length Then Return value
        Dim padded(length - 1) As Byte
        Array.Copy(value, 0, padded, length - value.Length, value.Length)
        Return padded
    End Function

End Class

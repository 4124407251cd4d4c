' Encrypts and decrypts with RSACryptoServiceProvider using PKCS#1 v1.5 padding, for raw bytes and
' for UTF-8 text carried as Base64. Each instance holds one provider, made as a new key of a given
' size or from a PEM string through RSA_PEM, and every method uses that provider. Input longer
' than one RSA block is cut into pieces that are processed one by one and joined, so decoding
' needs a key of the same size.
Imports System.IO
Imports System.Security.Cryptography

Public Class RSA

    Private rsaProvider As RSACryptoServiceProvider

    Public Sub New(ByVal keySize As Integer)

        Dim params As New CspParameters()
        ' Keys go to the machine key store rather than the current user's store.
        params.Flags = CspProviderFlags.UseMachineKeyStore

        rsaProvider = New RSACryptoServiceProvider(keySize, params)

    End Sub

    ''' <summary>A PEM public key, as the callers that pass one argument give it.</summary>
    Public Sub New(ByVal key As String)

        Me.New(key, RSA_PEM.PEM_TYPE.PUBLIC)

    End Sub

    Public Sub New(ByVal pem As String, ByVal [type] As RSA_PEM.PEM_TYPE)

        rsaProvider = RSA_PEM.FromPEM(pem, [type]).GetRSA()

    End Sub

    Public Function ToXML(Optional ByVal convertToPublic As Boolean = False) As String

        ' Private parameters appear only when the key holds them and convertToPublic is False; a
        ' public-only key always gives public XML.
        Return rsaProvider.ToXmlString(Not (rsaProvider.PublicOnly OrElse convertToPublic))

    End Function

    Public Function ToPEM(Optional ByVal convertToPublic As Boolean = False) As RSA_PEM

        Return New RSA_PEM(rsaProvider, convertToPublic)

    End Function

    Public Function Encode(ByVal str As String) As String

        Return Convert.ToBase64String(Encode(System.Text.Encoding.UTF8.GetBytes(str)))

    End Function

    Public Function Encode(ByVal data As Byte()) As Byte()

        ' With the False flag, padding costs 11 bytes per block, so a 2048-bit key takes 256 - 11
        ' = 245 plaintext bytes per block.
        Dim blockLen As Integer = CInt(rsaProvider.KeySize / 8 - 11)

        If data.Length <= blockLen Then
            Return rsaProvider.Encrypt(data, False)
        End If

        ' A 600-byte input with a 2048-bit key is read as 245, 245 and 110 bytes, giving three
        ' 256-byte blocks, 768 bytes in all.
        Using dataStream As New MemoryStream(data)
            Using encStream As New MemoryStream()

                Dim buffer(blockLen - 1) As Byte
                Dim readLen As Integer = dataStream.Read(buffer, 0, blockLen)

                While readLen > 0
                    ' The last read may be short, so the block is sized to readLen and not to the
                    ' buffer.
                    Dim block(readLen - 1) As Byte
                    Array.Copy(buffer, 0, block, 0, readLen)

                    Dim encBlock As Byte() = rsaProvider.Encrypt(block, False)
                    encStream.Write(encBlock, 0, encBlock.Length)

                    readLen = dataStream.Read(buffer, 0, blockLen)
                End While

                Return encStream.ToArray()

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Gives Nothing for null or empty text, for text that is not Base64, and for any decryption
    ''' failure.
    ''' </summary>
    Public Function DecodeOrNull(ByVal str As String) As String

        If String.IsNullOrEmpty(str) Then
            Return Nothing
        End If

        Dim byts As Byte() = Nothing

        Try
            byts = Convert.FromBase64String(str)
        Catch
        End Try

        If byts Is Nothing Then
            Return Nothing
        End If

        Dim val As Byte() = DecodeOrNull(byts)

        If val Is Nothing Then
            Return Nothing
        End If

        Return System.Text.Encoding.UTF8.GetString(val)

    End Function

    Public Function DecodeOrNull(ByVal data As Byte()) As Byte()

        Try

            ' Ciphertext blocks are exactly the key size in bytes, so the input is cut at 256-byte
            ' boundaries for a 2048-bit key; a wrong key or a damaged block makes Decrypt throw,
            ' and the Catch turns that into Nothing.
            Dim blockLen As Integer = CInt(rsaProvider.KeySize / 8)

            If data.Length <= blockLen Then
                Return rsaProvider.Decrypt(data, False)
            End If

            Using dataStream As New MemoryStream(data)
                Using decStream As New MemoryStream()

                    Dim buffer(blockLen - 1) As Byte
                    Dim readLen As Integer = dataStream.Read(buffer, 0, blockLen)

                    While readLen > 0
                        Dim block(readLen - 1) As Byte
                        Array.Copy(buffer, 0, block, 0, readLen)

                        Dim decBlock As Byte() = rsaProvider.Decrypt(block, False)
                        decStream.Write(decBlock, 0, decBlock.Length)

                        readLen = dataStream.Read(buffer, 0, blockLen)
                    End While

                    Return decStream.ToArray()

                End Using
            End Using

        Catch
            Return Nothing
        End Try

    End Function

End Class

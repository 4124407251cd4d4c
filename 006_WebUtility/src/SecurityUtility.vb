' Computes SHA-256 checksums over a JSON object's property values, storing or checking them in a
' named property, and wraps an RSA provider for PKCS#1 v1.5 encryption of data of any length.
' GenerateChecksum strips the checksum property, hashes the remaining values through
' GenerateSHA256String and appends the result. CompareChecksum reruns that on the same object,
' restores the stored value and compares both in a loop without early exit. The RSA class splits
' input into key-sized blocks and concatenates the per-block results.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Text

Public Module SecurityUtility
	''' <summary>
	''' Hashes the values of all other properties in their current order, each followed by the
	''' separator, then the key. For {"a":"x","b":1} with key "k" the input is "x|1|k"; with no key
	''' it is "x|1". Strings are taken raw, other values as compact JSON.
	''' </summary>
	Public Sub GenerateChecksum(ByRef obj As JObject, ByRef propName As String, ByRef secretKey As String, Optional ByVal separator As String = "|", Optional ByVal lowerCase As Boolean = True)
		Dim strchk = ""
		' Removing it first keeps the old checksum out of the hash; the new one is re-added at the
		' end, so afterwards the property is always the object's last.
		If obj.ContainsKey(propName) Then obj.Property(propName).Remove()
		For Each v In obj.PropertyValues
			strchk += If(v.Type = JTokenType.String, v.ToString, v.ToString(Formatting.None)) & separator
		Next
		If String.IsNullOrEmpty(secretKey) Then
			' Drops the trailing separator; Math.Max keeps an empty object from giving a negative
			' length, so it hashes "".
			strchk = strchk.Substring(0, Math.Max(0, strchk.Length - separator.Length))
		Else
			strchk += secretKey
		End If
		Dim checksum = GenerateSHA256String(strchk)
		obj.Add(propName, If(lowerCase, checksum.ToLower, checksum.ToUpper))
	End Sub

	Public Function CompareChecksum(ByRef obj As JObject, ByRef propName As String, ByRef secretKey As String, Optional ByVal separator As String = "|") As Boolean
		If Not obj.ContainsKey(propName) Then Return False
		Dim storedChecksum = CStr(obj.Property(propName).Value)
		' This mutates obj: the checksum property moves to the end and briefly holds the
		' recomputed value, which is then replaced by the stored one, so only the property order
		' changes.
		GenerateChecksum(obj, propName, secretKey, separator)
		Dim chk = CStr(obj.Property(propName).Value)
		obj.Property(propName).Value = storedChecksum
		' Both sides are lowercased, so an upper-case stored checksum still matches; the null
		' check covers a stored value that converts to Nothing.
		Return storedChecksum IsNot Nothing AndAlso FixedTimeEquals(chk.ToLower, storedChecksum.ToLower)
	End Function

	Private Function FixedTimeEquals(a As String, b As String) As Boolean
		' Seeding with the length difference makes a prefix unequal to the longer string; every
		' character pair is ORed in, with no early exit.
		Dim diff As Int32 = a.Length Xor b.Length
		For i As Int32 = 0 To Math.Min(a.Length, b.Length) - 1
			diff = diff Or (AscW(a(i)) Xor AscW(b(i)))
		Next
		Return diff = 0
	End Function

	Public Function GenerateSHA256String(inputString As String) As String
		Dim hasher As SHA256 = SHA256.Create()
		Dim bytes As Byte() = Encoding.UTF8.GetBytes(inputString)
		Dim hash As Byte() = hasher.ComputeHash(bytes)
		Dim stringBuilder As New StringBuilder()
		For i As Int32 = 0 To hash.Length - 1
			' Each of the 32 hash bytes becomes two lowercase hex digits, giving 64 characters.
			stringBuilder.Append(hash(i).ToString("X2").ToLower())
		Next
		Return stringBuilder.ToString()
	End Function

End Module

Public Class RSA

	Private provider As RSACryptoServiceProvider

	Public Sub New(keySize As Int32)
		Dim cspPara As New CspParameters()
		cspPara.Flags = CspProviderFlags.UseMachineKeyStore
		Me.provider = New RSACryptoServiceProvider(keySize, cspPara)
	End Sub
	Public Sub New(pem As String, type As RSA_PEM.PEM_TYPE)
		Me.provider = RSA_PEM.FromPEM(pem, type).GetRSA()
	End Sub

	Public Function ToXML(Optional convertToPublic As Boolean = False) As String
		' Private parameters are exported only when the provider holds them and convertToPublic is
		' False.
		Return Me.provider.ToXmlString(Not Me.provider.PublicOnly AndAlso Not convertToPublic)
	End Function

	Public Function ToPEM(Optional convertToPublic As Boolean = False) As RSA_PEM
		Return New RSA_PEM(Me.provider, convertToPublic)
	End Function


	Public Function Encode(str As String) As String
		Return Convert.ToBase64String(Encode(Encoding.UTF8.GetBytes(str)))
	End Function

	Public Function Encode(data As Byte()) As Byte()
		' PKCS#1 v1.5 padding takes 11 bytes per block: with a 2048-bit key, 600 input bytes
		' become chunks of 245, 245 and 110, each encrypting to 256 bytes, 768 in all.
		Dim maxLength As Integer = Me.provider.KeySize / 8 - 11
		If data.Length <= maxLength Then Return Me.provider.Encrypt(data, False)
		Using stream = New IO.MemoryStream(data)
			Using output As New IO.MemoryStream()
				Dim buffer = New Byte(maxLength - 1) {}
				Dim bytesRead = stream.Read(buffer, 0, maxLength)
				Do While bytesRead > 0
					' The last chunk is usually shorter than the buffer, so only the bytes
					' actually read are encrypted.
					Dim tmpBuf = New Byte(bytesRead - 1) {}
					Array.Copy(buffer, 0, tmpBuf, 0, bytesRead)
					Dim encryptedBytes As Byte() = Me.provider.Encrypt(tmpBuf, False)
					output.Write(encryptedBytes, 0, encryptedBytes.Length)
					bytesRead = stream.Read(buffer, 0, maxLength)
				Loop
				Return output.ToArray()
			End Using
		End Using
	End Function

	Public Function DecodeOrNull(str As String) As String
		If String.IsNullOrEmpty(str) Then Return Nothing
		Dim data As Byte() = Nothing
		Try
			data = Convert.FromBase64String(str)
		Catch
		End Try
		If data Is Nothing Then Return Nothing
		data = Me.DecodeOrNull(data)
		If data Is Nothing Then Return Nothing
		Return Encoding.UTF8.GetString(data)
	End Function

	Public Function DecodeOrNull(data As Byte()) As Byte()
		Try
			' Ciphertext is split into whole key-size blocks, 256 bytes for a 2048-bit key,
			' matching what Encode emits per chunk.
			Dim maxLength As Integer = Me.provider.KeySize / 8
			If data.Length <= maxLength Then Return Me.provider.Decrypt(data, False)
			Using stream = New IO.MemoryStream(data)
				Using output As New IO.MemoryStream()
					Dim buffer = New Byte(maxLength - 1) {}
					Dim bytesRead = stream.Read(buffer, 0, maxLength)
					Do While bytesRead > 0
						Dim tmpBuf = New Byte(bytesRead - 1) {}
						Array.Copy(buffer, 0, tmpBuf, 0, bytesRead)
						Dim decryptedBytes As Byte() = Me.provider.Decrypt(tmpBuf, False)
						output.Write(decryptedBytes, 0, decryptedBytes.Length)
						bytesRead = stream.Read(buffer, 0, maxLength)
					Loop
					Return output.ToArray()
				End Using
			End Using
		Catch
			' Any failure, such as a wrong key or a block that does not decrypt, returns Nothing
			' for the whole input.
			Return Nothing
		End Try
	End Function

End Class

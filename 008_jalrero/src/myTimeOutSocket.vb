Imports System.Net.Sockets

''' <summary>
''' Opens a TcpClient within a time limit. Throws when the connection fails or the time runs out;
''' sock1.TDHSendMsg maps that to its "-2" error.
''' </summary>
Public Class myTimeOutSocket
    Public Shared Function Connect(ByVal host As String, ByVal port As Int32, ByVal timeoutMs As Int32) As TcpClient
        Dim client As New TcpClient()
        Try
            Dim ar As IAsyncResult = client.BeginConnect(host, port, Nothing, Nothing)
            If Not ar.AsyncWaitHandle.WaitOne(timeoutMs) Then
                Throw New TimeoutException("Connect to " & host & ":" & port & " timed out after " & timeoutMs & " ms")
            End If
            client.EndConnect(ar)
            Return client
        Catch
            client.Close()
            Throw
        End Try
    End Function
End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

'Sends one request to the running listener, over the transport it listens on, and returns its answer.
Public Class AsynchronousClient

    Public Function StartClient(ByVal message As String) As String
        Dim request As Byte() = Encoding.ASCII.GetBytes(message & ",<EOF>")
        Dim answer(1024) As Byte
        Dim received As Integer

        If slistener.UDP Then
            'After a request, slistener.localEndPoint holds the last client's address; the UDP listener is on every address of Port.
            Using client As New UdpClient()
                Dim remoteEP As New IPEndPoint(slistener.ipAddress, slistener.Port)
                client.Send(request, request.Length, remoteEP)
                answer = client.Receive(remoteEP)
                received = answer.Length
            End Using
        Else
            Using client As New Socket(slistener.localEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                client.Connect(slistener.localEndPoint)
                client.Send(request)
                received = client.Receive(answer)
            End Using
        End If

        Return Encoding.ASCII.GetString(answer, 0, received)
    End Function
End Class

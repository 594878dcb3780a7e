Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

' A small SMTP server of the test's own on 127.0.0.1 (config.ini smtp=127.0.0.1): it takes one message
' and keeps the whole conversation, commands, headers and the text (decoded from base64).
Public Class SmtpCatcher
    Implements IDisposable

    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 25)
    Private ReadOnly Worker As Task(Of String)

    Public Sub New()
        Listener.Start()
        Worker = Task.Run(Function() Receive())
    End Sub

    Private Function Receive() As String
        Dim talk As New StringBuilder
        Using client As TcpClient = Listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
            writer.AutoFlush = True
            writer.Write("220 localhost" & vbCrLf)
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing
                talk.AppendLine(line)
                If line.ToUpper() = "DATA" Then
                    writer.Write("354 go on" & vbCrLf)
                    Dim headers As String = "", body As String = ""
                    line = reader.ReadLine()
                    While line <> ""
                        headers &= line & vbLf
                        line = reader.ReadLine()
                    End While
                    line = reader.ReadLine()
                    While line <> "."
                        body &= line & vbLf
                        line = reader.ReadLine()
                    End While
                    talk.Append(headers).AppendLine()
                    talk.Append(If(headers.Contains("Content-Transfer-Encoding: base64"), Encoding.UTF8.GetString(Convert.FromBase64String(body)), body))
                End If
                If line.ToUpper() = "QUIT" Then Exit While
                writer.Write("250 OK" & vbCrLf)
                line = reader.ReadLine()
            End While
            writer.Write("221 bye" & vbCrLf)
        End Using
        Return talk.ToString()
    End Function

    Public Function Message() As String
        Return If(Worker.Wait(20000), Worker.Result, "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class slistener

    'Listens on localEndPoint over TCP; each client sends one request ending with ",<EOF>" and gets one answer.
    Public Sub StartTCP()

        While True
            Try
                Array.Clear(LicenseCount, 0, UBound(LicenseCount))
                listener = New Socket(localEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                listener.Bind(localEndPoint)
                listener.Listen(BackLog)

                Do
                    handler = listener.Accept()
                    data = Nothing
                    Dim bytesRec As Integer
                    Do
                        bytesRec = handler.Receive(bytes)
                        data += Encoding.ASCII.GetString(bytes, 0, bytesRec)
                    Loop Until bytesRec = 0 Or data.IndexOf("<EOF>") <> -1
                    RemoteIP = CType(handler.RemoteEndPoint, IPEndPoint).Address.ToString
                    RemoteIpAdd = RemoteIP

                    If RecoveryAttempt > 0 Then
                        RecoveryAttempt = 0
                        LogMsg = "Recovered from Exception and listening again via TCP Port " & Port
                        LogListnerDetails(LogMsg)
                    End If

                    If TraceRequest Then
                        LogRequest(data, True)
                    End If

                    result = ProcessRequest(data)
                    handler.Send(Encoding.ASCII.GetBytes(result))
                    LogMsg = CStr(Convert.ToInt32(ClientRequest(0)) + 1) & "," & result & ",<EOF>"
                    If TraceRequest Then
                        LogRequest(LogMsg, False)
                    End If
                    handler.Shutdown(SocketShutdown.Both)
                    handler.Close()
                Loop
            Catch ex As Exception

                result = "Error, " & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.GetType.ToString & vbCrLf & ex.StackTrace
                LogServerException(result)
                If handler IsNot Nothing AndAlso handler.Connected Then
                    handler.Send(Encoding.ASCII.GetBytes(result))
                    handler.Close()
                End If
                listener.Close()

                If TraceRequest AndAlso ClientRequest IsNot Nothing Then
                    LogMsg = "Exception: " & CStr(Convert.ToInt32(ClientRequest(0)) + 1) & result & " With Error code " & ex.Data.ToString & ". Restarted,<EOF>"
                    LogRequest(LogMsg, True)
                End If

                If AutoRecovery Then

                    RecoveryAttempt = RecoveryAttempt + 1

                    result = "Recovery attempt " & RecoveryAttempt & "..."
                    LogServerException(result)
                    If RecoveryAttempt > 3 Then
                        result = "Recovery attempts not successful for TCP Connection. Hence, terminating the program."
                        LogServerException(result)
                        End
                    Else
                        Continue While
                    End If
                Else
                    Exit While
                End If
            End Try

        End While

    End Sub
End Class

Imports Xunit

' The service's start, settings and stop (jobs 1-4, 12), through mono-service as the README starts it.
Public Class ServiceTests

    ' Encode(11), the answer to a connection check: Hex(11 + 23), a random hex code, then the length of the first part.
    Private Const Connected As String = "^22[0-9A-F]{1,2}2$"

    <Fact>
    Public Sub StartsListeningAndAnswersConnectionCheckAndMachineInfo()
        Using p As New ProgramFolder()
            p.Start()
            Assert.Matches(Connected, p.Send("10"))
            Dim info() As String = p.Send("130").Split(","c)
            Assert.Equal(3, info.Length)
            Assert.Equal(Net.Dns.GetHostName(), info(0))
            Assert.Equal("127.0.0.1", info(1))
            Assert.Contains("User defined port " & p.Port & " is set through Config.ini", p.Log("QUAROTO.log"))
            Assert.Contains("QUAROTO Service Is listening through Default IP Address 127.0.0.1 via TCP Port: " & p.Port, p.Log("QUAROTO.log"))
            Assert.Contains("QUAROTO Server Started", p.Log("QUAROTO.log"))
        End Using
    End Sub

    <Fact>
    Public Sub StopsOnSigtermAndOnTheStopClientsTerminateRequest()
        Using p As New ProgramFolder()
            p.Start()
            Assert.StartsWith("Error, Remote Terminate is blocked. Hence, 127.0.0.2 cannot terminate", p.Send("-49999", "127.0.0.2"))
            Assert.Matches(Connected, p.Send("10"))
            p.Signal("TERM")
            Assert.True(p.WaitForExit())
            Assert.Contains("QUAROTO Shut-down", p.Log("QUAROTO.log"))
        End Using
        ' QUAROTO.OnsTime, which OnStop arms, sends -49999 to the endpoint that ReadConfigini sets, over TCP and over UDP.
        For Each transport As String In {"tcp", "udp"}
            Using p As New ProgramFolder("port_type " & transport)
                p.Start()
                Assert.Matches(Connected, If(transport = "udp", p.SendUdp("10"), p.Send("10")))
                Environment.SetEnvironmentVariable("USEPORT", p.Port.ToString())
                Environment.SetEnvironmentVariable("PORT_TYPE", transport)
                Try
                    Call New QUAROTO.slistener().ReadConfigini()
                    QUAROTO.QUAROTO.OnsTime(Nothing, Nothing)
                Finally
                    Environment.SetEnvironmentVariable("USEPORT", Nothing)
                    Environment.SetEnvironmentVariable("PORT_TYPE", Nothing)
                End Try
                Assert.True(p.WaitForExit())
                Assert.Contains("QUAROTO Shut-down", p.Log("QUAROTO.log"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub EnvironmentPortTakesPrecedenceOverConfigIni()
        ' config.ini's last useport line is port 1; USEPORT names the folder's own port.
        Using p As New ProgramFolder("useport=1")
            p.Start("USEPORT", p.Port.ToString())
            Assert.Matches(Connected, p.Send("10"))
            Assert.Contains("User defined port 1 is set through Config.ini", p.Log("QUAROTO.log"))
            Assert.Contains("User defined port " & p.Port & " is set through Environmental Variable", p.Log("QUAROTO.log"))
        End Using
    End Sub

    <Fact>
    Public Sub UdpPortTypeAnswersOverUdpAndRegistersTheClientsAddress()
        Using p As New ProgramFolder("port_type=udp")
            p.Start()
            Assert.Matches(Connected, p.SendUdp("10"))
            Assert.Contains("via UDP Port: " & p.Port, p.Log("QUAROTO.log"))
            ' Request 150 stores the client's address (RemoteIpAdd) before it mails the code; no mail server listens here.
            Assert.StartsWith("Error, ", p.SendUdp("150,ALICE,ACME,555,ALICE@EXAMPLE.ORG,UK,1002030405123,10.1"))
            Assert.Equal("127.0.0.1", p.Query("SELECT IPAddress FROM CAEPIPE_LEAD WHERE ClientName = ?", "ALICE"))
        End Using
    End Sub

    <Fact>
    Public Sub TraceOnWritesRequestsAndAnswersToTraceLog()
        Using p As New ProgramFolder("trace on")
            p.Start()
            Dim answer As String = p.Send("10")
            Assert.Contains("Check Connection", p.Log("Trace.log"))
            Assert.Contains("Connected," & answer & ",", p.Log("Trace.log"))
        End Using
    End Sub

    <Fact>
    Public Sub AutoRecoveryListensAgainAfterAFaultyRequestAndItsAbsenceStopsTheListener()
        Using p As New ProgramFolder("autorecovery=yes")
            p.Start()
            Assert.StartsWith("Error, ", p.Send("ABC"))
            Assert.Matches(Connected, p.Send("10"))
            Assert.Contains("Recovered from Exception and listening again via TCP Port " & p.Port, p.Log("QUAROTO.log"))
        End Using
        Using p As New ProgramFolder()
            p.Start()
            Assert.StartsWith("Error, ", p.Send("ABC"))
            Assert.Throws(Of Net.Sockets.SocketException)(Function() p.Send("10", waitSeconds:=0))
        End Using
        ' A UDP port that another socket holds: every attempt fails to bind, and the program ends after the last.
        Using p As New ProgramFolder("port_type udp", "autorecovery=yes"), holder As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            holder.ExclusiveAddressUse = True ' Mono reuses addresses by default
            holder.Bind(New Net.IPEndPoint(Net.IPAddress.Any, p.Port))
            p.Start()
            Assert.True(p.WaitForExit())
            Assert.Contains("Recovery attempts not successful for UDP Connection", p.Log("QUAROTO.log"))
        End Using
    End Sub

    <Fact>
    Public Sub RetiredAndUnknownCodesAreRefused()
        Using p As New ProgramFolder()
            p.Start()
            Assert.Equal("Error, Unknown request CHECK_BORROWED for DALTATO License Manager version 10.xx", p.Send("1000"))
            Assert.Equal("Error, Unknown request 12345, for DALTATO License Manager Version 10.xx", p.Send("12345"))
        End Using
    End Sub
End Class

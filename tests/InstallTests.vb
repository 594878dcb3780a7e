Imports System.IO
Imports System.Net
Imports Xunit

' The service's installer under Mono's installutil (job 13) and the AutoInstall window under Xvfb (job 14).
Public Class InstallTests
    Private Const EnvironmentKey As String = "system\CurrentControlSet\control\Session Manager\Environment"

    <Fact>
    Public Sub InstallerWritesTheHostNameWhenEmptyAndSkipIp()
        Using p As New ProgramFolder()
            p.Run("mono", "/usr/lib/mono/4.5/installutil.exe QUAROTO.exe").WaitForExit()
            Assert.Equal(Dns.GetHostName(), p.GetValue("LocalMachine", EnvironmentKey, "QUAROTO"))
            Assert.Equal("YES", p.GetValue("LocalMachine", EnvironmentKey, "SKIPIP"))
            p.SetKey("LocalMachine", EnvironmentKey, "QUAROTO", "SERVER1")
            p.Run("mono", "/usr/lib/mono/4.5/installutil.exe QUAROTO.exe").WaitForExit()
            Assert.Equal("SERVER1", p.GetValue("LocalMachine", EnvironmentKey, "QUAROTO"))
            Assert.Equal("YES", p.GetValue("LocalMachine", EnvironmentKey, "SKIPIP"))
        End Using
    End Sub

    <Fact>
    Public Sub WindowWritesTheSettingsAndStartsTheService()
        Using p As New ProgramFolder()
            Dim window As Process = p.Run("mono", "AutoInstall.exe")
            Assert.True(window.WaitForExit(60000))
            Assert.Equal(0, window.ExitCode)
            Assert.Equal(Dns.GetHostName(), p.GetValue("LocalMachine", EnvironmentKey, "QUAROTO"))
            Assert.Equal("YES", p.GetValue("LocalMachine", EnvironmentKey, "SKIPIP"))
            Assert.Equal("1", p.GetValue("LocalMachine", "system\CurrentControlSet\Services\quaroto", "DelayedAutostart"))
            Assert.Matches("^22[0-9A-F]{1,2}2$", p.Send("10"))
        End Using
    End Sub

    <Fact>
    Public Sub WindowKeepsASetHostNameAndShowsTheErrorWithoutTheServiceKey()
        Using p As New ProgramFolder()
            p.SetKey("LocalMachine", EnvironmentKey, "QUAROTO", "SERVER1")
            Directory.Delete(Path.Combine(p.Dir, "registry/LocalMachine/system/currentcontrolset/services"), True)
            Dim window As Process = p.Run("mono", "AutoInstall.exe")
            ' The error shows in a message box with the program's name, and the program waits on it; OK ends it.
            Dim box As String = ""
            Dim deadline As Date = Now.AddSeconds(60)
            While box = "" And Now < deadline
                Threading.Thread.Sleep(500)
                box = p.Run("xdotool", "search --name ^AutoInstall$").StandardOutput.ReadToEnd().Trim()
            End While
            Assert.False(window.HasExited)
            p.Run("xdotool", "key --window " & box & " Return").WaitForExit()
            Assert.True(window.WaitForExit(20000))
            Assert.Equal(0, window.ExitCode)
            Assert.Equal("SERVER1", p.GetValue("LocalMachine", EnvironmentKey, "QUAROTO"))
            Assert.Equal("YES", p.GetValue("LocalMachine", EnvironmentKey, "SKIPIP"))
            Assert.False(p.Running())
        End Using
    End Sub
End Class

Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Public Class Form1

    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.Form1)
    End Sub

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.Show()
        ' Fires once after two seconds, so the window shows before the blocking work.
        Dim LStop As New System.Timers.Timer(2000)
        AddHandler LStop.Elapsed, AddressOf OnTime
        LStop.AutoReset = False
        LStop.Enabled = True
    End Sub

    Public Shared Sub OnTime(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            Dim QUAROTO As String
            QUAROTO = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\control\Session Manager\Environment", True).GetValue("QUAROTO")

            ' An absent value returns Nothing, which equals "" here, so a missing or empty entry
            ' gets the host name.
            If QUAROTO = "" Then
                Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\control\Session Manager\Environment", True).SetValue("QUAROTO", System.Net.Dns.GetHostName)
            End If

            ' Waits without timeout, so configuration finishes before the service starts.
            Shell("""" & VB6.GetPath & "\ConfigService.exe"" config quaroto type=interact type=own", AppWinStyle.Hide, True, -1)
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\control\Session Manager\Environment", True).SetValue("SKIPIP", "YES")
            ' Needs the service key; otherwise OpenSubKey returns Nothing and this fails into the
            ' Catch.
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\Services\quaroto", True).SetValue("DelayedAutostart", 1)
            Shell("cmd.exe /c net start quaroto", AppWinStyle.Hide, True, -1)
            End
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            End
        End Try
    End Sub
End Class

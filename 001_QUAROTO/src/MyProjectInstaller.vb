''' <summary>
''' RunInstaller(True) lets installer tools such as InstallUtil find and run this class.
''' </summary>
<System.ComponentModel.RunInstallerAttribute(True)> Public Class MyProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public WithEvents QUAROTO_PR As System.ServiceProcess.ServiceProcessInstaller
    Public WithEvents QUAROTO_S As System.ServiceProcess.ServiceInstaller
    Public QUAROTO_ST As System.ServiceProcess.ServiceType

    Public Sub New()
        ' Create the QUAROTO_PR process installer object instance.
        QUAROTO_PR = New System.ServiceProcess.ServiceProcessInstaller()
        ' Create the QUAROTO_S ServiceInstaller object instance.
        QUAROTO_S = New System.ServiceProcess.ServiceInstaller()
        ' Set the account under which the process should run.
        QUAROTO_PR.Account = ServiceProcess.ServiceAccount.LocalSystem
        ' Set the service type.
        QUAROTO_ST = ServiceProcess.ServiceType.InteractiveProcess
        ' Set the password under which the process should run.
        QUAROTO_PR.Password = Nothing
        ' Set the user name under which the process should run.
        QUAROTO_PR.Username = Nothing

        QUAROTO_S.DisplayName = "QUAROTO"
        ' Set the name under which the process should run..
        QUAROTO_S.ServiceName = "QUAROTO"
        ' Set the service startup type.
        QUAROTO_S.StartType = ServiceProcess.ServiceStartMode.Automatic
        ' Delayed start only takes effect because StartType is Automatic.
        QUAROTO_S.DelayedAutoStart = True

        ' The ServiceInstaller needs a ServiceProcessInstaller in the same collection, or
        ' installing fails.
        Installers.Add(QUAROTO_PR)
        Installers.Add(QUAROTO_S)
    End Sub

    Protected Overrides Sub OnAfterInstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.OnAfterInstall(savedState)
        Dim MyReg As String
        Dim SYSREG As Microsoft.Win32.RegistryKey
        SYSREG = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\control\Session Manager\Environment", True)
        ' CStr(Nothing) gives "", so a missing value counts as empty.
        MyReg = CStr(SYSREG.GetValue("QUAROTO"))
        ' The host name is written only when no value exists, so a reinstall keeps an existing
        ' value.
        If MyReg = "" Then
            SYSREG.Close()
            SYSREG = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\control\Session Manager\Environment", True)
            SYSREG.SetValue("QUAROTO", System.Net.Dns.GetHostName)
        End If
        SYSREG.Close()
        SYSREG = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("system\CurrentControlSet\control\Session Manager\Environment", True)
        ' This value is overwritten to YES on every install.
        SYSREG.SetValue("SKIPIP", "YES")
        SYSREG.Close()

        ' The service is registered by now, but installing does not start it.
        Using mysrv As New System.ServiceProcess.ServiceController(QUAROTO_S.ServiceName)
            mysrv.Start()
        End Using
    End Sub

End Class

Imports System.ServiceProcess
Imports System.Timers

Public Class QUAROTO
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        ' This call is required by the Component Designer.
        InitializeComponent()
    End Sub 'New

    Overloads Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub 'Dispose

    ' The main entry point for the process
    <System.MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' More than one user Service may run within the same process. To add
        ' another service to this process, add a second service object
        ' to the following array.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New QUAROTO}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub 'Main

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'QUAROTO
        '
        Me.ServiceName = "QUAROTO"
    End Sub

    'Override on start
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The listener is started from this one-shot timer instead of being called directly,
        ' so OnStart returns to the service controller without waiting for slistener.Main to
        ' run.
        Dim timer As New System.Timers.Timer(1000.0)
        AddHandler timer.Elapsed, AddressOf OnTime
        ' With AutoReset off, the timer raises Elapsed only once.
        timer.AutoReset = False
        timer.Enabled = True
    End Sub
    ' End of OnStart

    'Override on stop
    Protected Overrides Sub OnStop()
        Dim timer As New System.Timers.Timer(1000.0)
        ' Shutdown details are logged synchronously inside OnStop, before the one-second timer
        ' that sends the shutdown signal is armed.
        slistener.LogServerShutDetails()
        AddHandler timer.Elapsed, AddressOf OnsTime
        timer.AutoReset = False
        timer.Enabled = True
    End Sub ' End of OnStop

    Public Shared Sub OnTime(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Dim slist As New slistener
        slist.Main()
    End Sub

    Public Shared Sub OnsTime(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Dim client As New AsynchronousClient()
        client.StartClient(TERM.ToString())
    End Sub
End Class ' End of QUAROTO class

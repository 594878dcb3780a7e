Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A program folder of the test's own, laid as the build lays bin/: the built parts, License.mdb from the
' shipped schema, config.ini and a registry (stubs/registry) of its own. The service runs from it under
' Mono's service host, as the README starts it, and is spoken to on loopback.
Public Class ProgramFolder
    Implements IDisposable

    Public Const Product As String = "SOFTWARE\WIDGET"
    Public Const Refused As String = "The licence server refused the request"
    Private Shared LastPort As Integer = 15000
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "quaroto-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer = Interlocked.Increment(LastPort)
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ByVal ParamArray config() As String)
        Directory.CreateDirectory(Dir)
        For Each f As String In Directory.GetFiles(Bin).Where(Function(name) name.EndsWith(".exe") Or name.EndsWith(".dll"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        For Each f As String In Directory.GetFiles(Path.Combine(Bin, "registry"), "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(Dir, f.Substring(Bin.Length).TrimStart(Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        File.WriteAllLines(Path.Combine(Dir, "config.ini"), {"useport=" & Port, "smtp=127.0.0.1"}.Concat(config))
        Query(File.ReadAllText(Path.Combine(Bin, "License.sql")))
    End Sub

    ' Runs SQL on the folder's License.mdb, values as parameters; gives the first field of the first row.
    Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Dir, "License.mdb"))
            db.Open()
            Using cmd As New SqliteCommand(sql, db)
                For Each v As Object In values
                    cmd.Parameters.Add(New SqliteParameter With {.Value = v})
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A registry key in Mono's layout (a folder a key, lower case, values in values.xml); hive LocalMachine or ClassesRoot.
    Private Function KeyDir(ByVal hive As String, ByVal key As String) As String
        Return Path.Combine(Dir, "registry", hive, key.ToLower().Replace("\"c, "/"c))
    End Function

    Public Sub SetKey(ByVal hive As String, ByVal key As String, ByVal ParamArray nameValues() As String)
        Directory.CreateDirectory(KeyDir(hive, key))
        Dim values As New XElement("values")
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            values.Add(<value name=<%= nameValues(i) %> type="string"><%= nameValues(i + 1) %></value>)
        Next
        values.Save(Path.Combine(KeyDir(hive, key), "values.xml"))
    End Sub

    Public Function GetValue(ByVal hive As String, ByVal key As String, ByVal name As String) As String
        Dim file As String = Path.Combine(KeyDir(hive, key), "values.xml")
        If Not IO.File.Exists(file) Then Return Nothing
        Return XElement.Load(file).<value>.Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    Public Function KeyExists(ByVal hive As String, ByVal key As String) As Boolean
        Return Directory.Exists(KeyDir(hive, key))
    End Function

    ' An installed product with its licence keys, as the licence manager leaves them; Mono's registry tells
    ' value names apart by case, so the names that the code reads in two spellings are laid in both.
    Public Sub LayProduct()
        SetKey("LocalMachine", Product, "Activation Key", "AK1", "Host ID", "HID1", "Host Id", "HID1", "Pkey", "WPKEY",
               "Plicense", "PL1", "Mpusr", "17BE", "MPUSr", "17BE")
        SetKey("ClassesRoot", "WPKEY")
    End Sub

    ' A product's table in License.mdb for blockaccess and restrictusers, from the template that License.sql gives.
    Public Sub AddProductTable(ByVal name As String, ByVal clientName As String)
        Dim template As String = File.ReadAllLines(Path.Combine(Bin, "License.sql")).Single(Function(l) l.StartsWith("-- CREATE TABLE [NAME]"))
        Query(template.Substring(3).Replace("[NAME]", "[" & name & "]"))
        Query("INSERT INTO [" & name & "] (ClientName, IPAddress) VALUES (?, ?)", clientName, "127.0.0.1")
    End Sub

    Public Function Log(ByVal name As String) As String
        Dim file As String = Path.Combine(Dir, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Function Run(ByVal program As String, ByVal arguments As String, ByVal ParamArray env() As String) As Process
        Dim psi As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .WorkingDirectory = Dir, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        For i As Integer = 0 To env.Length - 1 Step 2
            psi.EnvironmentVariables(env(i)) = env(i + 1)
        Next
        Return Process.Start(psi)
    End Function

    ' Starts the service as the README does: mono-service, with its lock file in the folder.
    Public Sub Start(ByVal ParamArray env() As String)
        Run("mono-service", "-l:" & Path.Combine(Dir, "QUAROTO.lock") & " -d:" & Dir & " " & Path.Combine(Dir, "QUAROTO.exe"), env).WaitForExit()
        Dim deadline As Date = Now.AddSeconds(20)
        While Not Running() And Now < deadline
            Thread.Sleep(100)
        End While
    End Sub

    ' The service's pid is kept from its lock file, which mono-service removes while it stops.
    Private Pid As String = ""

    Public Function Running() As Boolean
        If Pid = "" Then Pid = Log("QUAROTO.lock").Trim()
        Return Pid <> "" AndAlso Directory.Exists("/proc/" & Pid)
    End Function

    Public Function WaitForExit() As Boolean
        Dim deadline As Date = Now.AddSeconds(20)
        While Running() And Now < deadline
            Thread.Sleep(200)
        End While
        Return Not Running()
    End Function

    Public Sub Signal(ByVal name As String)
        Process.Start("kill", "-" & name & " " & Pid).WaitForExit()
    End Sub

    ' One request over TCP, ended with ",<EOF>" as clients send it; retried while the listener is not up yet.
    Public Function Send(ByVal request As String, Optional ByVal fromAddress As String = "127.0.0.1", Optional ByVal waitSeconds As Integer = 20) As String
        Dim deadline As Date = Now.AddSeconds(waitSeconds)
        Do
            Try
                Using client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    client.Bind(New IPEndPoint(IPAddress.Parse(fromAddress), 0))
                    client.Connect(IPAddress.Loopback, Port)
                    client.Send(Encoding.ASCII.GetBytes(request & ",<EOF>"))
                    Dim answer As New StringBuilder, buffer(1023) As Byte, n As Integer
                    Do
                        n = client.Receive(buffer)
                        answer.Append(Encoding.ASCII.GetString(buffer, 0, n))
                    Loop While n > 0
                    Return answer.ToString()
                End Using
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionRefused AndAlso Now < deadline
                Thread.Sleep(200)
            End Try
        Loop
    End Function

    Public Function SendUdp(ByVal request As String) As String
        Using client As New UdpClient()
            client.Client.ReceiveTimeout = 1000
            Dim server As New IPEndPoint(IPAddress.Loopback, Port)
            For attempt As Integer = 1 To 20
                client.Send(Encoding.ASCII.GetBytes(request & ",<EOF>"), request.Length + 6, server)
                Try
                    Return Encoding.ASCII.GetString(client.Receive(server))
                Catch ex As SocketException
                End Try
            Next
        End Using
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Running() Then
            Signal("KILL")
            WaitForExit()
        End If
        Directory.Delete(Dir, True)
    End Sub
End Class

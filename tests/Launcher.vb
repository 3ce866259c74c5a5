Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' ConsoleLauncher run as the README starts it, with a home folder of its own (where the learning
''' application's log folder exists): the first instance is the server, each later one a client.
''' </summary>
Public Class Launcher
    Implements IDisposable

    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ClientErrors As String
    Private ReadOnly server As Process
    Private ReadOnly shown As New StringBuilder

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Home, ".config", "Desktop Learning Locker", "logs"))
        server = Start()
        AddHandler server.OutputDataReceived, Sub(sender, e) Append(e.Data)
        server.BeginOutputReadLine()
        For attempt = 1 To 100
            Try
                Probe()
                Exit For
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is IOException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    ''' <summary>Sends an empty request straight over the socket and gives the server's reply.</summary>
    Public Function Probe() As String
        Using client As New TcpClient("127.0.0.1", 9874) With {.ReceiveTimeout = 10000}, reply As New StreamReader(client.GetStream())
            client.GetStream().Write(Encoding.ASCII.GetBytes("<EOF>"), 0, 5)
            Return reply.ReadToEnd()
        End Using
    End Function

    Private Sub Append(ByVal line As String)
        SyncLock shown
            shown.AppendLine(line)
        End SyncLock
    End Sub

    Private Function Start(ByVal ParamArray arguments() As String) As Process
        Dim info As New ProcessStartInfo(Path.Combine(Folder, "ConsoleLauncher"),
            "ConsoleLauncher.exe " & String.Join(" ", arguments.Select(Function(a) """" & a & """"))) With {
            .WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>Runs a client with these arguments and gives the reply it prints.</summary>
    Public Function Send(ByVal ParamArray arguments() As String) As String
        Using client = Start(arguments)
            Dim reply = client.StandardOutput.ReadToEnd()
            ClientErrors = client.StandardError.ReadToEnd()
            client.WaitForExit()
            Return reply.Trim()
        End Using
    End Function

    ''' <summary>A file of the home folder whose lines name=value are macros for the Office stand-in.</summary>
    Public Function Artifact(ByVal name As String, ByVal ParamArray macros() As String) As String
        Dim file = Path.Combine(Home, name)
        IO.File.WriteAllLines(file, macros)
        Return file
    End Function

    Public ReadOnly Property Log As String
        Get
            Return IO.File.ReadAllText(Path.Combine(Home, ".config", "Desktop Learning Locker", "logs", "logCL.log"))
        End Get
    End Property

    ''' <summary>Sends exitApp and gives what the server printed (the Office stand-in's lines).</summary>
    Public Function [Stop]() As String
        Send("exitApp")
        Assert.True(server.WaitForExit(30000), "exitApp left the server running")
        server.WaitForExit()
        Return shown.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
    End Sub

End Class

Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>Local servers, programs and temporary folders for the tests.</summary>
Module LocalServersAndFolders
    ''' <summary>Starts a server and waits until it listens on 127.0.0.1:port.</summary>
    Function StartServer(program As String, arguments As String, port As Integer) As Process
        ' UseShellExecute must be False for redirection to work. Both streams are redirected and
        ' read asynchronously with no line handler attached, so the server's output is drained and
        ' dropped rather than filling a pipe and stalling the server.
        Dim server = Process.Start(New ProcessStartInfo(program, arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        ' Startup is judged only by a successful TCP connect to the port. If WaitFor gives up, the
        ' assert fails the test with the command line in its message.
        Assert.True(TestApp.WaitFor(Function() Listens(port)), $"{program} {arguments} did not start")
        Return server
    End Function

    Function Listens(port As Integer) As Boolean
        Try
            ' Opening and at once closing a client connection is the whole probe. A refused
            ' connection throws SocketException, which becomes False.
            Using client As New TcpClient("127.0.0.1", port)
            End Using
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the system pick an unused loopback port. The listener is stopped before
        ' returning so the caller can bind that port itself.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Function NewFolder() As String
        ' The GUID in "N" form (32 hex digits, no hyphens) gives each call its own folder under
        ' the temp directory.
        Dim folder = Path.Combine(Path.GetTempPath(), "jalsarix-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs a program to its end (30 s at most) and returns what it printed.</summary>
    Function Run(program As String, arguments As String) As String
        Dim p = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read asynchronously before waiting. Otherwise a child that fills the
        ' pipe would block and WaitForExit could not return until the 30 s limit.
        Dim text = p.StandardOutput.ReadToEndAsync()
        If Not p.WaitForExit(30000) Then p.Kill()
        ' A run that was killed, or that exits with a non-zero code, fails the test here.
        Assert.True(p.HasExited AndAlso p.ExitCode = 0, $"{program} {arguments} failed")
        Return text.Result
    End Function
End Module

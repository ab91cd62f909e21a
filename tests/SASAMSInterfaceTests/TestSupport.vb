Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The tests share the key containers, the system folder and the stand-ins' ports, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport

    Function RepositoryRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "SASAMSInterface.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    ' The build output of a project under stubs/, in the configuration the tests were built in.
    Function StubProgram(ByVal project As String) As String
        Dim configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
        Return Path.Combine(RepositoryRoot(), "stubs", project, "bin", configuration, "net48", project & ".exe")
    End Function

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "sasams-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Makes a database file from the scripts, as the README says: sqlite3 file < script.
    Sub MakeDatabase(ByVal databasePath As String, ByVal ParamArray scripts As String())
        Dim sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & databasePath & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
        For Each script As String In scripts
            sqlite.StandardInput.WriteLine(If(script.EndsWith(".sql"), File.ReadAllText(Path.Combine(RepositoryRoot(), script)), script))
        Next
        sqlite.StandardInput.Close()
        sqlite.WaitForExit()
        Assert.Equal(0, sqlite.ExitCode)
    End Sub

    Function QueryDatabase(ByVal databasePath As String, ByVal sql As String) As String
        Dim sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & databasePath & """ """ & sql & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim result As String = sqlite.StandardOutput.ReadToEnd().Trim()
        sqlite.WaitForExit()
        Return result
    End Function

    Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ' Starts a program and waits until it accepts connections on the port.
    Function StartServer(ByVal program As String, ByVal arguments As String, ByVal port As Integer) As Process
        Dim server As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.BeginOutputReadLine()
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return server
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        server.Kill()
        Throw New TimeoutException(program & " did not start")
    End Function

    Sub StopServer(ByVal server As Process)
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
    End Sub

End Module

Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The tests share the key containers, the system folder and the stand-ins' ports, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by every test class. Module members are used without qualification.
''' </summary>
Module TestSupport

    ''' <summary>
    ''' Walks up from the test's base directory until the folder holding the solution file is found.
    ''' TrimEnd is needed because BaseDirectory ends in a separator, and GetDirectoryName would
    ''' otherwise return the same folder.
    ''' </summary>
    Function RepositoryRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "SASAMSInterface.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    ' The build output of a project under stubs/, in the configuration the tests were built in.
    Function StubProgram(ByVal project As String) As String
        ' BaseDirectory is the build folder, for example bin/Debug/net48/. Its parent's name,
        ' Debug, is the configuration that the stub is looked up in.
        Dim configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
        Return Path.Combine(RepositoryRoot(), "stubs", project, "bin", configuration, "net48", project & ".exe")
    End Function

    Function NewFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, so each call makes a distinct
        ' folder.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "sasams-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Makes a database file from the scripts, as the README says: sqlite3 file < script.
    Sub MakeDatabase(ByVal databasePath As String, ByVal ParamArray scripts As String())
        ' The path is quoted so that spaces survive. Standard input is redirected so that the
        ' scripts are piped in, as with shell redirection.
        Dim sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & databasePath & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
        For Each script As String In scripts
            ' An argument ending in ".sql" is read as a repository-relative file. Any other
            ' argument, such as the insert in ProgramTests, is sent as SQL text.
            sqlite.StandardInput.WriteLine(If(script.EndsWith(".sql"), File.ReadAllText(Path.Combine(RepositoryRoot(), script)), script))
        Next
        ' Closing standard input ends sqlite3's input so it can exit. Without this, WaitForExit
        ' would block.
        sqlite.StandardInput.Close()
        sqlite.WaitForExit()
        Assert.Equal(0, sqlite.ExitCode)
    End Sub

    Function QueryDatabase(ByVal databasePath As String, ByVal sql As String) As String
        ' The SQL is passed as one quoted argument, so it must contain no double quotes; the tests
        ' use single quotes only.
        Dim sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & databasePath & """ """ & sql & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Trim removes the final newline. A query with no rows gives an empty string.
        Dim result As String = sqlite.StandardOutput.ReadToEnd().Trim()
        sqlite.WaitForExit()
        Return result
    End Function

    Function FreePort() As Integer
        ' Port 0 asks the system for any free port. The listener is stopped at once so the server
        ' can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ' Starts a program and waits until it accepts connections on the port.
    Function StartServer(ByVal program As String, ByVal arguments As String, ByVal port As Integer) As Process
        Dim server As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is redirected and read asynchronously, so the server's output is drained
        ' and never fills the pipe.
        server.BeginOutputReadLine()
        ' 100 attempts of 100 ms each give the server about ten seconds to start listening.
        For attempt As Integer = 1 To 100
            Try
                ' A successful connection only proves the port is listening. It is closed again at
                ' once.
                Using client As New TcpClient("127.0.0.1", port)
                    Return server
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' The server is killed before the exception is thrown, so a server that failed to start
        ' does not linger.
        server.Kill()
        Throw New TimeoutException(program & " did not start")
    End Function

    Sub StopServer(ByVal server As Process)
        If Not server.HasExited Then server.Kill()
        ' Waiting ensures the process has ended before the next test starts.
        server.WaitForExit()
    End Sub

    ' The program's system folder under Mono's CommonApplicationData, and its control folder.
    Friend ReadOnly SystemFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "BralaRel", "SASAMSInterface", "SASAMSInterfaceSchool")
    Friend ReadOnly ControlFolder As String = Path.Combine(SystemFolder, "ControlSchoolInterface")

    Sub ClearSystemFolder()
        If Directory.Exists(SystemFolder) Then Directory.Delete(SystemFolder, True)
        ' Deleting the system folder recursively and then creating the control folder also
        ' recreates the system folder, so both exist and are empty.
        Directory.CreateDirectory(ControlFolder)
    End Sub

    Sub WriteCompressed(ByVal filePath As String, ByVal xml As String)
        ' VB disposes these resources in reverse order, so the gzip stream writes its ending
        ' before the file is closed.
        Using fileStream As New FileStream(filePath, FileMode.Create), gzip As New GZipStream(fileStream, CompressionMode.Compress)
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(xml)
            gzip.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ' A windows-style path, as the configuration files hold them.
    Function WindowsPath(ByVal ParamArray parts As String()) As String
        ' Path.Combine uses "/" on Mono; the slashes are turned back into backslashes. The
        ' MONO_IOMAP setting in RunProgram lets the program resolve them.
        Return Path.Combine(parts).Replace("/", "\")
    End Function

    Function SchoolConfiguration(ByVal databasePath As String, ByVal interfacePath As String) As String
        ' The values are joined in without escaping, so the paths must not contain XML special
        ' characters.
        Return "<SchoolConfiguration><DatabasePath>" & databasePath & "</DatabasePath><DatabaseUsername>Admin</DatabaseUsername><DatabasePassword /><InterfaceFilesPath>" & interfacePath &
            "</InterfaceFilesPath><TransmissionMedium>WCF</TransmissionMedium><TransmissionHostURL>127.0.0.1</TransmissionHostURL><TransmissionPort>8731</TransmissionPort>" &
            "<TransmissionFTPDirectory /><TransmissionUsername>school</TransmissionUsername><TransmissionPassword>secret</TransmissionPassword></SchoolConfiguration>"
    End Function

    ' Lays out the (cleared) system folder for one school database in folder made from the test data, with a first
    ' configuration whose database path is empty; returns the school's interface files path.
    Function SetUpSchool(ByVal folder As String) As String
        Dim configurations As String = Path.Combine(folder, "configurations")
        Directory.CreateDirectory(configurations)
        ' The system configuration points the program at the configurations folder, where the
        ' files below are read.
        WriteCompressed(Path.Combine(ControlFolder, "SASAMSInterfaceConfiguration.xml"), "<SASAMSInterfaceConfiguration><ConfigurationPath>" & WindowsPath(configurations) & "</ConfigurationPath></SASAMSInterfaceConfiguration>")
        MakeDatabase(Path.Combine(ControlFolder, "SASAMSInterfaceControlSchool.mdb"), "SASAMSInterfaceVELSANIAPrj/SASAMSInterfaceControl.sql")
        MakeDatabase(Path.Combine(folder, "school.mdb"), "stubs/Jet/SchoolDatabase.sql", "tests/SASAMSInterfaceTests/Data/SchoolData.sql")
        ' The name "a-empty" sorts before "b-school".
        WriteCompressed(Path.Combine(configurations, "a-empty.xml"), SchoolConfiguration("", WindowsPath(folder, "other")))
        WriteCompressed(Path.Combine(configurations, "b-school.xml"), SchoolConfiguration(WindowsPath(folder, "school.mdb"), WindowsPath(folder, "interface")))
        Return Path.Combine(folder, "interface")
    End Function

    ' Runs SASAMSInterfaceCMD.exe as users start it and answers its closing key press.
    Function RunProgram() As String
        Dim configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
        Dim program As String = Path.Combine(RepositoryRoot(), "SASAMSInterfacePrj", "bin", configuration, "net48", "SASAMSInterfaceCMD.exe")
        ' The program runs under mono with its quoted path, and with standard input and output
        ' redirected.
        Dim start As New ProcessStartInfo("mono", """" & program & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all makes Mono accept backslash paths and ignore letter case in file names.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim run As Process = Process.Start(start)
        ' The empty line is written up front. It waits in the pipe until the program asks for its
        ' closing key press.
        run.StandardInput.WriteLine()
        ' Output is read to the end before waiting for exit, so a full output pipe cannot block
        ' the program.
        Dim output As String = run.StandardOutput.ReadToEnd()
        ' The run gets 120000 ms, two minutes, to exit, or the test fails.
        Assert.True(run.WaitForExit(120000))
        Return output
    End Function

End Module

Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports Xunit

' Runs SASAMSInterfaceCMD.exe as users start it, in the school environment, on a system folder that the test lays out.
Public Class ProgramTests

    Private ReadOnly systemFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "BralaRel", "SASAMSInterface", "SASAMSInterfaceSchool")
    Private ReadOnly controlFolder As String = Path.Combine(systemFolder, "ControlSchoolInterface")
    Private ReadOnly folder As String = NewFolder()

    Public Sub New()
        If Directory.Exists(systemFolder) Then Directory.Delete(systemFolder, True)
        Directory.CreateDirectory(controlFolder)
    End Sub

    Shared Sub WriteCompressed(ByVal filePath As String, ByVal xml As String)
        Using fileStream As New FileStream(filePath, FileMode.Create), gzip As New GZipStream(fileStream, CompressionMode.Compress)
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(xml)
            gzip.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ' A windows-style path, as the configuration files hold them.
    Shared Function ConfigurationPath(ByVal filePath As String) As String
        Return filePath.Replace("/", "\")
    End Function

    Function SchoolConfiguration(ByVal databasePath As String, ByVal interfacePath As String) As String
        Return "<SchoolConfiguration><DatabasePath>" & databasePath & "</DatabasePath><DatabaseUsername>Admin</DatabaseUsername><DatabasePassword /><InterfaceFilesPath>" & interfacePath &
            "</InterfaceFilesPath><TransmissionMedium>WCF</TransmissionMedium><TransmissionHostURL>127.0.0.1</TransmissionHostURL><TransmissionPort>8731</TransmissionPort>" &
            "<TransmissionFTPDirectory /><TransmissionUsername>school</TransmissionUsername><TransmissionPassword>secret</TransmissionPassword></SchoolConfiguration>"
    End Function

    ' Lays out the system folder for one school database made from the test data, with a first configuration whose database path is empty.
    Function SetUpSchool() As String
        Dim configurations As String = Path.Combine(folder, "configurations")
        Directory.CreateDirectory(configurations)
        WriteCompressed(Path.Combine(controlFolder, "SASAMSInterfaceConfiguration.xml"), "<SASAMSInterfaceConfiguration><ConfigurationPath>" & ConfigurationPath(configurations) & "</ConfigurationPath></SASAMSInterfaceConfiguration>")
        MakeDatabase(Path.Combine(controlFolder, "SASAMSInterfaceControlSchool.mdb"), "001_SASAMSInterfaceVELSANIAPrj/src/SASAMSInterfaceControl.sql")
        MakeDatabase(Path.Combine(folder, "school.mdb"), "stubs/Jet/SchoolDatabase.sql", "tests/SASAMSInterfaceTests/Data/SchoolData.sql")
        WriteCompressed(Path.Combine(configurations, "a-empty.xml"), SchoolConfiguration("", ConfigurationPath(Path.Combine(folder, "other"))))
        WriteCompressed(Path.Combine(configurations, "b-school.xml"), SchoolConfiguration(ConfigurationPath(Path.Combine(folder, "school.mdb")), ConfigurationPath(Path.Combine(folder, "interface"))))
        Return Path.Combine(folder, "interface")
    End Function

    Shared Function RunProgram() As String
        Dim configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
        Dim program As String = Path.Combine(RepositoryRoot(), "002_SASAMSInterfacePrj", "src", "bin", configuration, "net48", "SASAMSInterfaceCMD.exe")
        Dim start As New ProcessStartInfo("mono", """" & program & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim run As Process = Process.Start(start)
        run.StandardInput.WriteLine()
        Dim output As String = run.StandardOutput.ReadToEnd()
        Assert.True(run.WaitForExit(120000))
        Return output
    End Function

    Function SystemLog() As String
        Return File.ReadAllText(Path.Combine(controlFolder, "SASAMSInterfaceSystem.log"))
    End Function

    <Fact>
    Public Sub ARunWritesEveryInterfaceFileAndMarksTheExportedRows()
        Dim interfacePath As String = SetUpSchool()
        RunProgram()

        Dim sent As String() = Directory.GetFiles(Path.Combine(interfacePath, "sending")).Select(Function(f) Path.GetFileName(f).Substring(0, 31)).OrderBy(Function(f) f).ToArray()
        Assert.Equal({"03", "04", "07", "09", "11", "13", "14", "15", "16", "31", "33"}.Select(Function(c) "SASAMSInterface_500123456_Tx" & c & "_").ToArray(), sent)
        Dim school As String = Path.Combine(folder, "school.mdb")
        Assert.Equal("A001|3" & vbLf & "A002|3" & vbLf & "A003|0" & vbLf & "A004|2" & vbLf & "A005|3" & vbLf & "A006|3", QueryDatabase(school, "select AccessionNo, TSStatusFlag from Learner_Info order by AccessionNo"))
        Assert.Matches("^SASAMSInterface_500123456_Tx07_\d{8}_\d{4}\.xml\|1$", QueryDatabase(school, "select TSSentFileName, TSDateLastUpdate is not null from Learner_Info where AccessionNo = 'A002'"))
        Assert.Equal("3|3", QueryDatabase(school, "select (select TSStatusFlag from General_Info), (select min(TSStatusFlag) from Educators)"))
        Dim control As String = Path.Combine(controlFolder, "SASAMSInterfaceControlSchool.mdb")
        Assert.Equal("11|1", QueryDatabase(control, "select count(*), max(TransactionFileSeqNo) from TransactionFiles where TransactionFileEmisCode = '500123456'"))
        Assert.True(File.Exists(Path.Combine(systemFolder, "backup", "SASAMSInterfaceControlSchool.mdb")))
        Assert.Contains("Processing terminated normally for 1 school(s)", SystemLog())
        Assert.Contains("Processing terminated abnormally for 1 school(s)", SystemLog())

        ' Without a new deployment the second run exports nothing and says why.
        Directory.Delete(Path.Combine(interfacePath, "sending"), True)
        RunProgram()
        Assert.Empty(Directory.GetFiles(Path.Combine(interfacePath, "sending")))
        Assert.Contains("WERE DETECTED FOR CORRECTION AS THE DATABASE WAS DEPLOYED ON 10/01/2026, 08:00, AND PROCESSED ON 10/01/2026, 08:00",
                        String.Join("", Directory.GetFiles(Path.Combine(interfacePath, "errors"), "*Correction_Report*").Select(Function(f) File.ReadAllText(f))))
    End Sub

    <Fact>
    Public Sub AMissingSystemConfigurationEndsTheRun()
        RunProgram()
        Assert.Contains("ERROR Processing cannot continue - missing system configuration path", SystemLog())
        Assert.False(Directory.Exists(Path.Combine(systemFolder, "backup")))
    End Sub

End Class

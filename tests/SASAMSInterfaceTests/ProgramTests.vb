Imports System.IO
Imports Xunit

' Runs SASAMSInterfaceCMD.exe as users start it, in the school environment, on a system folder that the test lays out.
Public Class ProgramTests

    ''' <summary>
    ''' xUnit makes a new class instance for each Fact, so every test gets its own fresh temporary
    ''' folder for its databases, configurations and interface files.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' Runs before each test, so no configuration, control database or log from an earlier run is
    ''' left behind. Only an empty control folder remains.
    ''' </summary>
    Public Sub New()
        ClearSystemFolder()
    End Sub

    Function SystemLog() As String
        Return File.ReadAllText(Path.Combine(ControlFolder, "SASAMSInterfaceSystem.log"))
    End Function

    <Fact>
    Public Sub ARunWritesEveryInterfaceFileAndMarksTheExportedRows()
        Dim interfacePath As String = SetUpSchool(folder)
        RunProgram()

        ' Cutting each name to 31 characters keeps "SASAMSInterface_500123456_Tx03_" and drops the
        ' run's timestamp, so the sorted prefixes can be compared exactly.
        Dim sent As String() = Directory.GetFiles(Path.Combine(interfacePath, "sending")).Select(Function(f) Path.GetFileName(f).Substring(0, 31)).OrderBy(Function(f) f).ToArray()
        Assert.Equal({"03", "04", "07", "09", "11", "13", "14", "15", "16", "31", "33"}.Select(Function(c) "SASAMSInterface_500123456_Tx" & c & "_").ToArray(), sent)
        Dim school As String = Path.Combine(folder, "school.mdb")
        ' sqlite3 joins columns with "|" and puts each row on its own line, so each learner reads
        ' as accession number and status flag.
        Assert.Equal("A001|3" & vbLf & "A002|3" & vbLf & "A003|0" & vbLf & "A004|2" & vbLf & "A005|3" & vbLf & "A006|3", QueryDatabase(school, "select AccessionNo, TSStatusFlag from Learner_Info order by AccessionNo"))
        ' The second column is a comparison, which sqlite3 prints as 1 when the update date has
        ' been set.
        Assert.Matches("^SASAMSInterface_500123456_Tx07_\d{8}_\d{4}\.xml\|1$", QueryDatabase(school, "select TSSentFileName, TSDateLastUpdate is not null from Learner_Info where AccessionNo = 'A002'"))
        Assert.Equal("3|3", QueryDatabase(school, "select (select TSStatusFlag from General_Info), (select min(TSStatusFlag) from Educators)"))
        Dim control As String = Path.Combine(ControlFolder, "SASAMSInterfaceControlSchool.mdb")
        ' There are eleven control rows, one for each file sent above, and the highest sequence
        ' number among them is 1.
        Assert.Equal("11|1", QueryDatabase(control, "select count(*), max(TransactionFileSeqNo) from TransactionFiles where TransactionFileEmisCode = '500123456'"))
        Dim schoolDatabases As String = "select count(*), SchoolDatabaseEMISCode, SchoolDatabaseDeploymentCode, SchoolDatabaseDeploymentDate, SchoolDatabaseExtractionFlag, SchoolDatabaseExtractionDate is not null from SchoolDatabases"
        Assert.Equal("1|500123456|D1|2026-01-10 08:00:00|1|1", QueryDatabase(control, schoolDatabases))
        Assert.True(File.Exists(Path.Combine(SystemFolder, "backup", "SASAMSInterfaceControlSchool.mdb")))
        ' The two configurations written by SetUpSchool give one school that ends normally and one
        ' that ends abnormally in the same run.
        Assert.Contains("Processing terminated normally for 1 school(s)", SystemLog())
        Assert.Contains("Processing terminated abnormally for 1 school(s)", SystemLog())

        ' Without a new deployment the second run exports nothing and says why.
        Directory.Delete(Path.Combine(interfacePath, "sending"), True)
        ' The sending folder was deleted first, so the empty folder found after this run was made
        ' by the run itself.
        RunProgram()
        Assert.Empty(Directory.GetFiles(Path.Combine(interfacePath, "sending")))
        Assert.Equal("1|500123456|D1|2026-01-10 08:00:00|1|1", QueryDatabase(control, schoolDatabases))
        Assert.Contains("WERE DETECTED FOR CORRECTION AS THE DATABASE WAS DEPLOYED ON 10/01/2026, 08:00, AND PROCESSED ON 10/01/2026, 08:00",
                        String.Join("", Directory.GetFiles(Path.Combine(interfacePath, "errors"), "*Correction_Report*").Select(Function(f) File.ReadAllText(f))))

        ' A school without an EMIS number, processed after that one, doesn't take its status.
        MakeDatabase(Path.Combine(folder, "no-emis.mdb"), "stubs/Jet/SchoolDatabase.sql", "insert into General_Info (EmisCode, TSSchoolStatus) values ('', 1);")
        WriteCompressed(Path.Combine(folder, "configurations", "c-no-emis.xml"), SchoolConfiguration(WindowsPath(folder, "no-emis.mdb"), WindowsPath(folder, "no-emis")))
        RunProgram()
        ' Single also checks that this school has exactly one log file.
        Dim noEmisLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "no-emis", "logs")).Single())
        Assert.Contains("ERROR Invalid EMIS Number", noEmisLog)
        ' Empty EMIS and status values in the log show that the previous school's values were not
        ' carried over.
        Assert.Contains("EMIS '', school status '', environment 's'", noEmisLog)
    End Sub

    <Fact>
    Public Sub AMissingSystemConfigurationEndsTheRun()
        ' SetUpSchool is not called here, so the control folder is empty and the system
        ' configuration file is missing.
        RunProgram()
        Assert.Contains("ERROR Processing cannot continue - missing system configuration path", SystemLog())
        Assert.False(Directory.Exists(Path.Combine(SystemFolder, "backup")))
        ' Without the system folder the system log can't be opened; the run still ends with its message.
        Directory.Delete(ControlFolder, True)
        ' RunProgram returns the program's standard output, which is where this message shows.
        Assert.Contains("ERROR Processing cannot continue - ", RunProgram())
    End Sub

End Class

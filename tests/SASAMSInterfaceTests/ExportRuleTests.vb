Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

' The rules the export rests on, through createInterfaceFiles as the program calls it.
Public Class ExportRuleTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder and the two
    ''' databases made in the constructor.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly school As String = Path.Combine(folder, "school.mdb")
    ''' <summary>
    ''' Only the folder is passed to createInterfaceFiles, yet the tests read sequence numbers and
    ''' set recovery mode in this file, so the export uses the control database found in that folder
    ''' under this name.
    ''' </summary>
    Private ReadOnly control As String = Path.Combine(folder, "SASAMSInterfaceControlSchool.mdb")
    Private ReadOnly interfacePath As String = Path.Combine(folder, "interface")

    Public Sub New()
        MakeDatabase(school, "stubs/Jet/SchoolDatabase.sql", "tests/SASAMSInterfaceTests/Data/SchoolData.sql")
        MakeDatabase(control, "SASAMSInterfaceVELSANIAPrj/SASAMSInterfaceControl.sql")
    End Sub

    ' Runs the export and gives the transaction categories of the files it wrote.
    Function Export() As String()
        ' Emptying sending first leaves only this run's files to list; a second export in the same
        ' test would otherwise also count the first run's files.
        If Directory.Exists(Path.Combine(interfacePath, "sending")) Then Directory.Delete(Path.Combine(interfacePath, "sending"), True)
        ' An empty string is the success result; any error text fails the test here, before the
        ' files are listed.
        Assert.Equal("", New SASamsInterfaceProcessor().createInterfaceFiles(folder, school, "Admin", "", WindowsPath(interfacePath), "s"))
        ' Index 28 is just after "Tx": in SASAMSInterface_500123456_Tx09_..., the 16-character
        ' prefix, nine-digit EMIS number, underscore and "Tx" fill indexes 0 to 27, so
        ' Substring(28, 2) gives "09".
        Return Directory.GetFiles(Path.Combine(interfacePath, "sending")).Select(Function(f) Path.GetFileName(f).Substring(28, 2)).OrderBy(Function(c) c).ToArray()
    End Function

    Sub Redeploy()
        ' Puts the deployment date one minute before now; the tests call this between two exports
        ' so that the second export runs as for a new deployment.
        MakeDatabase(school, "update LuritsDatabaseDeployment set DeploymentDate = datetime('now', 'localtime', '-1 minute');")
    End Sub

    Function SequenceNumbers() As String
        ' Gives code=sequence pairs in TransactionFileID order, joined by spaces, for example "3=1
        ' 4=1 ..." after a first export.
        Return QueryDatabase(control, "select group_concat(TransactionFileCode || '=' || TransactionFileSeqNo, ' ') from (select * from TransactionFiles order by TransactionFileID)")
    End Function

    <Fact>
    Public Sub LearnersWithoutANumberAreRegisteredAndTheOthersMaintained()
        ' A learner with no special-needs status is sent too.
        MakeDatabase(school, "update Learner_Info set LSENStatus = NULL where AccessionNo = 'A002';")
        Export()
        ' A001 comes out in the category 04 file and A002 in the category 07 file, each file
        ' holding just that one learner.
        Assert.Equal("A001", SentAccessionNumbers("04"))
        Assert.Equal("A002", SentAccessionNumbers("07"))
    End Sub

    ' The AccessionNo values in the sent file of a category (the learner fields are not encrypted).
    Function SentAccessionNumbers(ByVal category As String) As String
        ' \w* also matches an empty element, which then adds an empty entry to the joined result.
        Return String.Join(" ", Regex.Matches(SentXml(category), "<AccessionNo>(\w*)</AccessionNo>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    ' The sent file of a category, read from its gzip XML.
    Function SentXml(ByVal category As String) As String
        ' Single fails the test unless exactly one sent file matches the category's pattern, for
        ' example *_Tx33_*.
        Using sent As New GZipStream(File.OpenRead(Directory.GetFiles(Path.Combine(interfacePath, "sending"), "*_Tx" & category & "_*").Single()), CompressionMode.Decompress),
              reader As New StreamReader(sent)
            Return reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub BlankGradesAndAnOtherPartyAreExportedAndAFailedMarksQueryIsReported()
        MakeDatabase(school, "insert into CycleInfo (LowestGrade, HighestGrade) values (NULL, NULL);",
                     "insert into Seriousincidents (datayear, IncDate, IncType, CompType, CompName, CompGrade, PerpType, PerpLinkID, PerpName) values (strftime('%Y', 'now'), '2026-05-06 00:00:00', 1, 5, 'Visitor:8001015009087', 7, 3, 1, '');")
        Export()
        Assert.Matches("<LowestGrade></LowestGrade>\s*<HighestGrade></HighestGrade>", SentXml("03"))
        ' Two ComplainantGradeID tags are expected in the category 33 file once the extra incident
        ' is added.
        Assert.Equal(2, Regex.Matches(SentXml("33"), "<ComplainantGradeID").Count)

        ' A school database without the marks table is reported, not exported without marks.
        Redeploy()
        ' With ReportMarks dropped, the learner step fails and createInterfaceFiles returns its
        ' message instead of the empty success string.
        MakeDatabase(school, "drop table ReportMarks;")
        Assert.StartsWith("During interface processing: Learner interface processing:",
                          New SASamsInterfaceProcessor().createInterfaceFiles(folder, school, "Admin", "", WindowsPath(interfacePath), "s"))
    End Sub

    <Fact>
    Public Sub ANewDeploymentSendsEachCategoryUnderItsNextSequenceNumber()
        Export()
        ' After a first export, each of the eleven categories holds sequence number 1.
        Assert.Equal("3=1 4=1 7=1 9=1 11=1 13=1 14=1 15=1 16=1 31=1 33=1", SequenceNumbers())

        ' Outside recovery mode the school row, marked sent, stays back; the other categories take
        ' their sent rows again, each under its own next sequence number.
        Redeploy()
        ' Flag 2 marks A003 for sending again; the last assertion shows that the export then sets
        ' it to 3.
        MakeDatabase(school, "update Learner_Info set TSStatusFlag = 2 where AccessionNo = 'A003';")
        Assert.Equal({"04", "07", "09", "11", "13", "14", "15", "16", "31", "33"}, Export())
        ' Category 3 stays at 1 because no school file was written; every other category moves on
        ' to 2.
        Assert.Equal("3=1 4=2 7=2 9=2 11=2 13=2 14=2 15=2 16=2 31=2 33=2", SequenceNumbers())
        Assert.Equal("3", QueryDatabase(school, "select TSStatusFlag from Learner_Info where AccessionNo = 'A003'"))
    End Sub

    <Fact>
    Public Sub RecoveryModeSendsTheProcessedSchoolAgain()
        Export()
        Redeploy()
        ' With recovery mode set in the control database, the school category 03 is written again
        ' after redeployment.
        MakeDatabase(control, "update SchoolDatabases set SchoolDatabaseRecoveryMode1 = 1;")
        Assert.Contains("03", Export())
    End Sub

    <Fact>
    Public Sub ARejectedLearnerIsReportedAndLeftUnmarked()
        MakeDatabase(school, "update Learner_Info set Gender = 'Unknown' where AccessionNo = 'A002';")
        Export()
        ' The rejected learner keeps flag 2, while the accepted A001 moves to 3.
        Assert.Equal("2", QueryDatabase(school, "select TSStatusFlag from Learner_Info where AccessionNo = 'A002'"))
        Assert.Equal("3", QueryDatabase(school, "select TSStatusFlag from Learner_Info where AccessionNo = 'A001'"))
        ' Single requires exactly one rejected-learner report in the errors folder.
        Dim report As String = File.ReadAllText(Directory.GetFiles(Path.Combine(interfacePath, "errors"), "*Learner_Rejected_Report*").Single())
        Assert.Contains("AccessionNo: A002", report)
    End Sub

End Class

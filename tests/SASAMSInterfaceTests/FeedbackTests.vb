Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

' The feedback cycle: upload, feedback download and feedback applied to the school database.
Public Class FeedbackTests

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test starts from its own folder.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly school As String = Path.Combine(folder, "school.mdb")
    Private ReadOnly interfacePath As String = Path.Combine(folder, "interface")

    Private Function Files(ByVal subFolder As String, Optional ByVal pattern As String = "*") As String()
        ' Gives names only, sorted, so that arrays of names can be compared in order.
        Return Directory.GetFiles(Path.Combine(interfacePath, subFolder), pattern).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub ThreeRunsUploadFetchAndApplyTheFeedback()
        ClearSystemFolder()
        SetUpSchool(folder)
        Dim sending As String = Path.Combine(interfacePath, "sending")
        Directory.CreateDirectory(sending)
        ' This name does not follow the SASAMSInterface_<EMIS>_Tx<category> pattern, and the first
        ' run is expected to move the file to errors.
        File.WriteAllText(Path.Combine(sending, "bad-name.xml"), "<School />")
        ' Left from an earlier run: its only record has no AccessionNo, so the service fails it and keeps a report.
        WriteCompressed(Path.Combine(sending, "SASAMSInterface_500123456_Tx09_20260101_0900.xml"),
                        "<LearnerMovement><Header><Record type=""1""><ProvinceID>7</ProvinceID><EmisNumber>500123456</EmisNumber><TransactionCategoryID>9</TransactionCategoryID>" &
                        "<SequenceNumber>1</SequenceNumber></Record></Header><Record type=""2""><EmisNumber>500123456</EmisNumber><LearnerNumber>999999999</LearnerNumber><AccessionNo /></Record></LearnerMovement>")
        ' The program's endpoint is the stand-in's default port.
        Dim server As Process = StartServer("mono", StubProgram("RegistrationService") & " 8731 " & NewFolder(), 8731)
        ' The Finally stops the server even when an assertion fails, which leaves port 8731 free
        ' for any later test.
        Try
            RunProgram()
            ' The first run empties sending. The pattern counts only transaction files, so
            ' bad-name.xml, expected in errors, is not among the twelve in sent.
            Assert.Empty(Files("sending"))
            Assert.Equal(12, Files("sent", "SASAMSInterface_500123456_Tx*.xml").Length)
            Assert.Contains("bad-name.xml", Files("errors"))

            ' In status 8 the school only fetches and applies feedback.
            QueryDatabase(school, "update General_Info set TSSchoolStatus = 8")
            RunProgram()
            ' The second run fetches twelve feedback files into receiving and writes twelve
            ' SASAMSProcessedFile files to sent; the files are applied only in the third run.
            Assert.Equal(12, Files("receiving", "LURITSFeedbackFile_500123456_Tx*.xml").Length)
            Assert.Equal(12, Files("sent", "SASAMSProcessedFile_500123456_Tx*.xml").Length)
            ' The service's report on the failed leftover Tx09 file comes back into errors as a
            ' .txt file under the feedback name.
            Assert.Contains("LURITSFeedbackFile_500123456_Tx09_20260101_0900.txt", Files("errors"))
            Dim fetched As String = NewFolder()
            ' ReceiveFilesFromTest fetches the one named file into the given folder and returns
            ' True; the folder then holds only that file.
            Assert.True(New WCFServiceProcessor().ReceiveFilesFromTest("LURITSFeedbackFile_500123456_Tx09_20260101_0900.xml", fetched, "500123456"))
            Assert.Equal({"LURITSFeedbackFile_500123456_Tx09_20260101_0900.xml"}, Directory.GetFiles(fetched).Select(Function(f) Path.GetFileName(f)).ToArray())
            ' A file the service never received: nothing is written, whatever else the school has.
            Assert.False(New WCFServiceProcessor().ReceiveFilesFromTest("LURITSFeedbackFile_500123456_Tx99_20260101_0900.xml", fetched, "500123456"))
            ' The failed fetch added nothing, so the folder still holds just the earlier file.
            Assert.Single(Directory.GetFiles(fetched))

            ' The third run applies the fetched feedback.
            RunProgram()
        Finally
            StopServer(server)
        End Try
        Assert.Empty(Files("receiving"))
        ' Twelve files were received; receiving ends empty, but only eleven of them reach updated.
        Assert.Equal(11, Files("updated").Length)
    End Sub

    ' One feedback file as the service writes it: the header, the result records and the totals.
    Private Shared Function Feedback(ByVal category As String, ByVal successes As Integer, ByVal records As String, Optional ByVal emisNumber As String = "500123456") As String
        ' Each result record has one StatusID, so count is the number of records. For example,
        ' three learners with successes 2 give NumberOfRecords 3, NumberOfSuccesses 2 and
        ' NumberOfErrors 1.
        Dim count As Integer = Regex.Matches(records, "<StatusID>").Count
        Return "<LURITSFeedback><Header><Record type=""1""><ProvinceID>7</ProvinceID><EmisNumber>" & emisNumber & "</EmisNumber><TransactionCategoryID>" & category &
            "</TransactionCategoryID><SequenceNumber>1</SequenceNumber><ProblemHeader /></Record></Header>" & records & "<SuccessErrorTotals><Record type=""9""><NumberOfRecords>" & count &
            "</NumberOfRecords><NumberOfSuccesses>" & successes & "</NumberOfSuccesses><NumberOfErrors>" & (count - successes) & "</NumberOfErrors></Record></SuccessErrorTotals></LURITSFeedback>"
    End Function

    Private Shared Function Result(ByVal outer As String, ByVal inner As String, ByVal fields As String, ByVal status As Integer, ByVal reason As Integer) As String
        ' The record type follows the status: status 5 gives type 3, and any other status gives
        ' type 4.
        Return "<" & outer & "><" & inner & "><Record type=""" & If(status = 5, "3", "4") & """><EmisNumber>500123456</EmisNumber>" & fields & "<StatusID>" & status &
            "</StatusID><ReasonCodeID>" & reason & "</ReasonCodeID></Record></" & inner & "></" & outer & ">"
    End Function

    Private Shared Function Learner(ByVal accessionNo As String, ByVal learnerNumber As String, ByVal status As Integer, ByVal reason As Integer) As String
        ' Learner results go under LearnerInformation/LearnerBiographical, with the LURITS number
        ' placed before the AccessionNo.
        Return Result("LearnerInformation", "LearnerBiographical", "<LearnerNumber>" & learnerNumber & "</LearnerNumber><AccessionNo>" & accessionNo & "</AccessionNo>", status, reason)
    End Function

    Private Shared Function Personnel(ByVal idNumber As String, ByVal type As String, ByVal personnelId As String, ByVal status As Integer, ByVal reason As Integer) As String
        ' Personnel results carry the ID number, the type and the LURITS personnel ID, under
        ' PersonnelInformation/PersonnelBiographical.
        Return Result("PersonnelInformation", "PersonnelBiographical", "<PersonnelIDNumber>" & idNumber & "</PersonnelIDNumber><PersonnelType>" & type &
                      "</PersonnelType><LURITSPersonnelID>" & personnelId & "</LURITSPersonnelID>", status, reason)
    End Function

    ' Applies feedback files, named Tx01, Tx02... in order, through createInterfaceFiles on the test data, whose deployment the
    ' control database has already processed (so nothing is exported) and whose category 7 sequence number is 2; A002 has one ANA mark row.
    Private Sub ApplyFeedback(ByVal ParamArray feedbackFiles As String())
        ' Each call rebuilds the school database from the schema and the test data, then adds one
        ' ANA mark row for learner 2 in category 30 with flag 3.
        MakeDatabase(school, "stubs/Jet/SchoolDatabase.sql", "tests/SASAMSInterfaceTests/Data/SchoolData.sql", "insert into Ana2012FinalMarks (LearnerID, TSTransactionCategory, TSStatusFlag) values (2, 30, 3);")
        ' The category-7 TransactionFiles row at sequence 2 gives the rollback test its starting
        ' value.
        MakeDatabase(Path.Combine(folder, "SASAMSInterfaceControlSchool.mdb"), "SASAMSInterfaceVELSANIAPrj/SASAMSInterfaceControl.sql",
                     "insert into SchoolDatabases (SchoolDatabaseEMISCode, SchoolDatabaseDeploymentCode, SchoolDatabaseDeploymentDate, SchoolDatabaseExtractionFlag, SchoolDatabaseFeedbackFlag) values ('500123456', 'D1', '2026-01-10 08:00:00', 1, 1);" &
                     "insert into TransactionFiles (TransactionFileEmisCode, TransactionFileCode, TransactionFileName, TransactionFileSeqNo) values ('500123456', '7', 'SASAMSInterface_500123456_Tx07_20260101_0900.xml', 2);")
        Directory.CreateDirectory(Path.Combine(interfacePath, "receiving"))
        For i As Integer = 0 To feedbackFiles.Length - 1
            ' Each file name comes from the argument's position, not from its category: the second
            ' argument becomes Tx02 even when its header says category 30.
            WriteCompressed(Path.Combine(interfacePath, "receiving", "LURITSFeedbackFile_500123456_Tx" & (i + 1).ToString("00") & "_20260101_0900.xml"), feedbackFiles(i))
        Next
        ' Here the interface path is passed unchanged, without WindowsPath; an empty result means
        ' no error.
        Assert.Equal("", New SASamsInterfaceProcessor().createInterfaceFiles(folder, school, "Admin", "", interfacePath, "s"))
        Assert.Empty(Files("sending"))
    End Sub

    <Fact>
    Public Sub FirstRegistrationResultsNumberTheLearners()
        ' Then ANA marks results: A002 is the second learner but has one mark row; A005's record has no ReasonCodeID.
        ApplyFeedback(Feedback("4", 2, Learner("A001", "100000007", 5, 0) & Learner("A006", "", 5, 0) & Learner("A004", "", 4, 1)),
                      Feedback("30", 1, Learner("A002", "123456789", 4, 2) & Learner("A005", "223456789", 5, 0).Replace("<ReasonCodeID>0</ReasonCodeID>", "")))
        ' A001 gets its number, status 5, reason 0, R and category 7. A006 succeeds without a
        ' number and still gets R and 7. The rejected A004 gets N and category 6.
        Assert.Equal("A001|100000007|5|0|R|7" & vbLf & "A004||4|1|N|6" & vbLf & "A006||5|0|R|7", QueryDatabase(school, "select AccessionNo, LuritsNumber, TSStatusFlag, TSReasonCode, LURITSStatus, TSTransactionCategory from Learner_Info where AccessionNo in ('A001', 'A004', 'A006') order by AccessionNo"))
        Assert.Equal({"LURITSFeedbackFile_500123456_Tx01_20260101_0900.xml", "LURITSFeedbackFile_500123456_Tx02_20260101_0900.xml"}, Files("updated"))
        ' A002, rejected in the category-30 file, gets status 4, reason 2 and P. A005's record has
        ' no ReasonCodeID, yet its reason is stored as 0.
        Assert.Equal("A002|4|2|P" & vbLf & "A005|5|0|R", QueryDatabase(school, "select AccessionNo, TSStatusFlag, TSReasonCode, LURITSStatus from Learner_Info where AccessionNo in ('A002', 'A005') order by AccessionNo"))
        ' The mark row takes category 7 and A002's status and reason, along with the ANA program's
        ' TSLastUpdatedBy text.
        Assert.Equal("7|4|2|ANA marks feedback program", QueryDatabase(school, "select TSTransactionCategory, TSStatusFlag, TSReasonCode, TSLastUpdatedBy from Ana2012FinalMarks"))
    End Sub

    <Fact>
    Public Sub AnotherSchoolsFileGoesToErrorsAndOneWithoutSuccessesRollsTheSequenceBack()
        ' The first file's header names another EMIS number; the second file is category 7 with no
        ' successes.
        ApplyFeedback(Feedback("4", 1, Learner("A001", "100000007", 5, 0), "500999999"), Feedback("7", 0, Learner("A002", "123456789", 4, 1)))
        Assert.Equal({"LURITSFeedbackFile_500123456_Tx01_20260101_0900.xml"}, Files("errors", "LURITS*"))
        Assert.Equal({"LURITSFeedbackFile_500123456_Tx02_20260101_0900.xml"}, Files("updated"))
        ' The other school's file left A001 untouched, with no number and flag 2, while the
        ' rejected A002 still receives the returned LURITS number.
        Assert.Equal("A001||2|" & vbLf & "A002|123456789|4|1", QueryDatabase(school, "select AccessionNo, LuritsNumber, TSStatusFlag, TSReasonCode from Learner_Info where AccessionNo in ('A001', 'A002') order by AccessionNo"))
        ' For the zero-success category-7 file, the control row's file name is emptied and its
        ' sequence number goes from 2 back to 1.
        Assert.Equal("|1", QueryDatabase(Path.Combine(folder, "SASAMSInterfaceControlSchool.mdb"), "select TransactionFileName, TransactionFileSeqNo from TransactionFiles where TransactionFileCode = '7'"))
    End Sub

    <Fact>
    Public Sub PersonnelResultsUpdateEducatorsAndStaffByIDNumber()
        ApplyFeedback(Feedback("13", 1, Personnel("7501015009082", "Educator", "723456789", 5, 0)), Feedback("16", 0, Personnel("6504040012086", "Staff", "", 4, 3)))
        ' The educator result arrives in a category-13 file, but the row is stored with category
        ' 14.
        Assert.Equal("723456789|5|0|14|R|Educator feedback program", QueryDatabase(school, "select LuritsNumber, TSStatusFlag, TSReasonCode, TSTransactionCategory, LURITSStatus, TSLastUpdatedBy from Educators where IDNumber = '7501015009082'"))
        ' An educator with no result in the feedback keeps flag 2.
        Assert.Equal("2", QueryDatabase(school, "select TSStatusFlag from Educators where IDNumber = '8002020012084'"))
        Assert.Equal("4|3|Staff feedback program", QueryDatabase(school, "select TSStatusFlag, TSReasonCode, TSLastUpdatedBy from StaffMembers"))
        ' Both files are moved to updated, including the one without successes.
        Assert.Equal(2, Files("updated").Length)
    End Sub

End Class

Imports System.IO
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

' The processor's other public jobs: importing the service's school, learner and educator files
' into a school database, the console test of one feedback file and the POP transmission register.
Public Class ImportTests

    Private Const SchoolSchema As String = "stubs/Jet/SchoolDatabase.sql"
    ''' <summary>
    ''' A new folder per test instance. The import's receiving folder sits under import, beside the
    ''' errors folder that rejected files reach.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly receiving As String = Path.Combine(folder, "import", "receiving")

    ' Writes a gzip file as the service sends it: a header record (type 1), the records (each given
    ' as name, value, name, value ...) under the wrapper elements, and the totals.
    Shared Sub WriteFile(ByVal filePath As String, ByVal provinceId As String, ByVal emisNumber As String, ByVal category As String,
                         ByVal recordType As String, ByVal wrapper As String, ByVal ParamArray records As String()())
        ' createDocument comes before any node is added.
        Dim xmlp As New SASamsInterfaceXMLProcessor()
        xmlp.createDocument()
        ' Import files use the same LURITSFeedback root and type-1 header record as feedback
        ' files.
        Dim root = xmlp.addChildOfRoot("LURITSFeedback")
        Dim header = xmlp.addChildOfChild(xmlp.addChildOfChild(root, "Header"), "Record", "type", "1")
        xmlp.addChildOfChild(header, "ProvinceID", Nothing, Nothing, provinceId)
        xmlp.addChildOfChild(header, "EmisNumber", Nothing, Nothing, emisNumber)
        xmlp.addChildOfChild(header, "TransactionCategoryID", Nothing, Nothing, category)
        Dim parent = root
        ' Each part of the wrapper path becomes a nested element. For example,
        ' LearnerInformation/LearnerBiographical gives two levels, and the records go under the
        ' inner one.
        For Each name As String In wrapper.Split("/"c)
            parent = xmlp.addChildOfChild(parent, name)
        Next
        For Each fields As String() In records
            Dim record = xmlp.addChildOfChild(parent, "Record", "type", recordType)
            ' Fields come as name/value pairs, so each array needs an even length; an odd length
            ' would index past the end at fields(i + 1).
            For i As Integer = 0 To fields.Length - 1 Step 2
                xmlp.addChildOfChild(record, fields(i), Nothing, Nothing, fields(i + 1))
            Next
        Next
        Dim totals = xmlp.addChildOfChild(xmlp.addChildOfChild(root, "SuccessErrorTotals"), "Record", "type", "9")
        ' The totals report every record as a success and none as an error.
        xmlp.addChildOfChild(totals, "NumberOfRecords", Nothing, Nothing, CStr(records.Length))
        xmlp.addChildOfChild(totals, "NumberOfSuccesses", Nothing, Nothing, CStr(records.Length))
        xmlp.addChildOfChild(totals, "NumberOfErrors", Nothing, Nothing, "0")
        xmlp.saveDocument(filePath)
    End Sub

    ' Import files of the three categories, two records each (the educators a third), with codes to map.
    Sub WriteSchoolFile(ByVal provinceId As String, ByVal emisNumber As String)
        ' The first school's codes all map to values. The second school has no street,
        ' Specialisation 42 and zero flags, so those fields come out blank or as the other value.
        WriteFile(Path.Combine(receiving, "school.xml"), provinceId, emisNumber, "18", "2", "SchoolInformation",
                  New String() {"EmisNumber", "500123456", "StreetNumber", "1", "StreetName", "School Street", "Specialisation", "2", "DoubleShiftSchool", "1",
                                "InstitutionOwnership", "2", "Section21ID", "1", "TextbooksID", "1", "LowestGrade", "3", "HighestGrade", "9"},
                  New String() {"EmisNumber", "500123457", "Specialisation", "42", "Section21ID", "0", "TextbooksID", "0", "LowestGrade", "1", "HighestGrade", "14"})
    End Sub

    Sub WriteLearnerFile(ByVal provinceId As String, ByVal emisNumber As String)
        ' The second learner carries codes that match no value, such as preferred language 99 and
        ' province 0, and has no street.
        WriteFile(Path.Combine(receiving, "learners.xml"), provinceId, emisNumber, "19", "2", "LearnerInformation/LearnerBiographical",
                  New String() {"LearnerNumber", "111111111", "LearnerSurname", "Mokoena", "LearnerName1", "Thabo", "AccessionNo", "L1", "BirthDate", "2013-01-01",
                                "PopulationGroupID", "1", "GenderID", "1", "HomeLanguageID", "5", "LanguageTeachingLearningID", "2", "PreferredLanguageID", "4",
                                "GradeID", "9", "SNEStatusID", "3", "StreetNo", "12", "StreetName", "Main Rd", "PreviousProvinceID", "7", "ImmigrantID", "1"},
                  New String() {"LearnerNumber", "222222222", "LearnerSurname", "Smith", "LearnerName1", "Anna", "AccessionNo", "L2", "BirthDate", "2012-02-02",
                                "PopulationGroupID", "4", "GenderID", "2", "HomeLanguageID", "6", "LanguageTeachingLearningID", "9", "PreferredLanguageID", "99",
                                "GradeID", "2", "SNEStatusID", "2", "PreviousProvinceID", "0", "ImmigrantID", "0"})
        ' Activity records beside the learners: 1 and 3 for the first learner, 5 and 21 (Other) for the second.
        Dim xmlp As New SASamsInterfaceXMLProcessor()
        ' The saved file is read back and extended, so the activity records sit beside the learner
        ' records in the same file.
        xmlp.createDocument()
        xmlp.getDocument(Path.Combine(receiving, "learners.xml"), "sasams")
        For Each activity As String() In {New String() {"111111111", "1"}, New String() {"111111111", "3"}, New String() {"222222222", "5"}, New String() {"222222222", "21"}}
            ' Each activity gets its own LearnerActivity element, added under the first
            ' LearnerInformation node the XPath finds.
            Dim record = xmlp.addChildOfChild(xmlp.addChildOfChild(xmlp.getAnyNodeSet("//LearnerInformation")(0), "LearnerActivity"), "Record", "type", "3")
            xmlp.addChildOfChild(record, "LearnerNumber", Nothing, Nothing, activity(0))
            xmlp.addChildOfChild(record, "ExtraCurricularActivitiesID", Nothing, Nothing, activity(1))
        Next
        ' Saving to the same path replaces the file that WriteFile wrote.
        xmlp.saveDocument(Path.Combine(receiving, "learners.xml"))
    End Sub

    Sub WriteEducatorFile(ByVal provinceId As String, ByVal emisNumber As String)
        ' The third educator repeats the first one's ID number with a different reason left.
        WriteFile(Path.Combine(receiving, "educators.xml"), provinceId, emisNumber, "20", "2", "EducatorInformation",
                  New String() {"educatorNumber", "7501015009082", "luritsEducatorID", "423456789", "EducatorSurname", "Pretorius", "PopulationGroupID", "4",
                                "HomeLanguageID", "1", "PostLevelID", "3", "ActualPositionID", "1", "ActingPositionID", "9", "TeachingLevelID1", "3",
                                "TeachingLevelID2", "5", "REQVQualificationID", "14", "ReasonLeftID", "2", "CauseOfDeathID", "1"},
                  New String() {"educatorNumber", "8002020012084", "EducatorSurname", "Khumalo", "PopulationGroupID", "1", "HomeLanguageID", "10",
                                "DisabilityStatusID", "3", "REQVQualificationID", "99"},
                  New String() {"educatorNumber", "7501015009082", "EducatorSurname", "Pretorius", "ReasonLeftID", "5"})
    End Sub

    ' Runs the export on the test data, as a caller does first so that the instance knows its
    ' school (500123456, Gauteng = 7), then writes the files into a receiving folder and imports
    ' them into an empty school database.
    Function Import(ByVal writeFiles As Action, Optional ByVal targetSql As String = "") As String
        Dim school As String = Path.Combine(folder, "school.mdb")
        ' The school database holds the test data that the export, and so the school this instance
        ' learns, comes from.
        MakeDatabase(school, SchoolSchema, "tests/SASAMSInterfaceTests/Data/SchoolData.sql")
        MakeDatabase(Path.Combine(folder, "SASAMSInterfaceControlSchool.mdb"), "SASAMSInterfaceVELSANIAPrj/SASAMSInterfaceControl.sql")
        Dim target As String = Path.Combine(folder, "import.mdb")
        ' The import target starts from the schema plus optional extra SQL, such as the ExtraMural
        ' table and unique index of the first test.
        MakeDatabase(target, SchoolSchema, targetSql)
        Dim processor As New SASamsInterfaceProcessor()
        ' The export's result is not checked; the export runs only for what the instance learns
        ' about its school.
        processor.createInterfaceFiles(WindowsPath(folder), WindowsPath(school), "Admin", "", WindowsPath(folder, "interface"), "s")

        Directory.CreateDirectory(receiving)
        writeFiles()
        ' ImportFeedbackFiles returns an empty string when every file was handled without error.
        Assert.Equal("", processor.ImportFeedbackFiles(WindowsPath(target), "Admin", "", WindowsPath(receiving), "s"))
        Return target
    End Function

    <Fact>
    Public Sub SchoolLearnerAndEducatorFilesAreImported()
        Dim target As String = Import(Sub()
                                          WriteSchoolFile("7", "500123456")
                                          WriteLearnerFile("7", "500123456")
                                          WriteEducatorFile("7", "500123456")
                                      End Sub, "create table ExtraMural (Learnerid INTEGER, Athletics TEXT, Boxing TEXT, Chess TEXT, Cricket TEXT, Dance TEXT, DebatingSociety TEXT, Drama TEXT, " &
                                               "DrumMajorettes TEXT, Hockey TEXT, Karate TEXT, Music TEXT, Netball TEXT, Rugby TEXT, Soccer TEXT, Softball TEXT, Swimming TEXT, Tennis TEXT, VisualArt TEXT, " &
                                               "Volleyball TEXT, WaterSports TEXT, Other TEXT); create unique index EducatorIDNumber on Educators (IDNumber);")
        ' Both learners are stored with flag 3, in the order the file lists them.
        Assert.Equal("111111111|Mokoena|Thabo|L1|3" & vbLf & "222222222|Smith|Anna|L2|3", QueryDatabase(target, "select LuritsNumber, SName, FName, AccessionNo, TSStatusFlag from Learner_Info order by ID"))
        ' The second educator had no luritsEducatorID, so its LuritsNumber is empty; EdID follows
        ' file order.
        Assert.Equal("1|7501015009082|423456789|Pretorius|1" & vbLf & "2|8002020012084||Khumalo|1", QueryDatabase(target, "select EdID, IDNumber, LuritsNumber, SName, TSStatusFlag from Educators order by EdID"))
        ' School: the header's province, joined street, ownership and flags; grades are the code minus 2.
        Assert.Equal("500123456|1|18|Gauteng|1 School Street|Church|Y|Private/Independent|21|1" & vbLf & "500123457|1|18|Gauteng| ||N|Public|Non21|0",
                     QueryDatabase(target, "select EmisCode, TSStatusFlag, TSTransactionCategory, ProvincialDep, Address1, Specialisation, DoubleShifts, Ownership, SGBStatus, Textbooks from General_Info order by SchoolID"))
        ' Grades are the code minus 2, with no clamping: 3 and 9 give 1 and 7, while 1 and 14 give
        ' -1 and 12.
        Assert.Equal("1|7" & vbLf & "-1|12", QueryDatabase(target, "select LowestGrade, HighestGrade from CycleInfo order by rowid"))
        ' Learners: population group, gender, renumbered languages (unknown = 13), grade, swapped SNE status, province.
        Assert.Equal("African/Black|Male|4|2|8|7|2|12 Main Rd|Gauteng|Immigrant" & vbLf & "White|Female|11|5|13|0|3| ||SA Citizen",
                     QueryDatabase(target, "select Race, Gender, HomeLanguage, InstructionLanguage, PreferredLanguage, Grade, LSENStatus, Address1, PreviousSchoolProvince, Citizenship from Learner_Info order by ID"))
        ' Educators: population group, language, post level, positions, phases, qualification, disability; Mortality: reason and cause.
        Assert.Equal("White|Afrikaans|03|Principal|Other|No|Yes|No|Yes|REQV 14 (Matric + *4 years training)|None" & vbLf &
                     "African/Black|IsiZulu||||No|No|No|No|Without|Physical",
                     QueryDatabase(target, "select Race, Homelanguage, PostLevel, Actual, Acting, GradeR, [Primary], Intermediate, [Secondary], Qualification, DisabilityStatus from Educators order by EdID"))
        ' Educator 1's reason left and cause of death become Death and Illness; educator 2, which
        ' has neither, still gets a Mortality row with blanks.
        Assert.Equal("1|Educators|Death|Illness" & vbLf & "2|Educators||", QueryDatabase(target, "select Linkid, Category, Incident, Mortality from Mortality order by rowid"))
        ' Each learner's own activities; the third educator repeats the first's ID number, so neither it nor a Mortality row is stored.
        Assert.Equal("1|yes|yes|No|No" & vbLf & "2|No|No|yes|yes", QueryDatabase(target, "select Learnerid, Athletics, Chess, Dance, Other from ExtraMural order by Learnerid"))
    End Sub

    <Fact>
    Public Sub AFileForAnotherSchoolOrProvinceGoesToErrors()
        Dim target As String = Import(Sub()
                                          WriteLearnerFile("7", "500999999")
                                          WriteEducatorFile("2", "500123456")
                                      End Sub)
        ' The learner file names another school and the educator file another province, so neither
        ' file adds a row.
        Assert.Equal("0|0", QueryDatabase(target, "select (select count(*) from Learner_Info), (select count(*) from Educators)"))
        Assert.Empty(Directory.GetFiles(receiving))
        ' Both files leave receiving and go to the errors folder beside it.
        Assert.Equal({"educators.xml", "learners.xml"}, Directory.GetFiles(Path.Combine(folder, "import", "errors")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub TheTestSchoolsFeedbackFileIsAppliedAndMovedToUpdated()
        Dim database As String = Path.Combine(folder, "school.mdb")
        ' General_Info holds only the school that the feedback header names, at flag 2.
        MakeDatabase(database, SchoolSchema, "insert into General_Info (EmisCode, TSStatusFlag) values ('200100027', 2);")
        Dim feedback As String = Path.Combine(folder, "feedback")
        Directory.CreateDirectory(Path.Combine(feedback, "receiving"))
        Dim feedbackFile As String = Path.Combine(feedback, "receiving", "school.xml")
        ' A category-3 feedback file with one type-3 record carrying status 5 and reason 0.
        WriteFile(feedbackFile, "2", "200100027", "3", "3", "SchoolInformation", New String() {"EmisNumber", "200100027", "StatusID", "5", "ReasonCodeID", "0"})

        Dim processor As New SASamsInterfaceProcessor()
        ' testFeedbackProcessor returns Done here, and also later when the file goes to errors
        ' instead.
        Assert.Equal("Done", processor.testFeedbackProcessor(WindowsPath(database), "Admin", "", WindowsPath(feedback), WindowsPath(feedbackFile), "s"))
        Assert.Equal("5|0|School maintenance feedback program", QueryDatabase(database, "select TSStatusFlag, TSReasonCode, TSLastUpdatedBy from General_Info"))
        ' The applied file is moved from receiving to updated under the same name.
        Assert.True(File.Exists(Path.Combine(feedback, "updated", "school.xml")))
        Assert.False(File.Exists(feedbackFile))
        ' Another school's file goes to errors and changes nothing.
        WriteFile(feedbackFile, "2", "200100099", "3", "3", "SchoolInformation", New String() {"EmisNumber", "200100027", "StatusID", "4", "ReasonCodeID", "3"})
        ' The header names another school while the record still names this one; the file is
        ' rejected all the same.
        Assert.Equal("Done", processor.testFeedbackProcessor(WindowsPath(database), "Admin", "", WindowsPath(feedback), WindowsPath(feedbackFile), "s"))
        Assert.Equal("5|0", QueryDatabase(database, "select TSStatusFlag, TSReasonCode from General_Info"))
        Assert.True(File.Exists(Path.Combine(feedback, "errors", "school.xml")))

        ' An empty feedback folder path gives this text instead of Done.
        Assert.Equal("Invalid file path", New SASamsInterfaceProcessor().testFeedbackProcessor(WindowsPath(database), "Admin", "", "", WindowsPath(feedbackFile), "s"))
    End Sub

    <Fact>
    Public Sub TheRegisterListsTheSendingFolderIndexForIndex()
        Directory.CreateDirectory(Path.Combine(folder, "sending"))
        For Each name As String In {"b.xml", "a.xml", "c.xml"}
            File.WriteAllText(Path.Combine(folder, "sending", name), name)
        Next
        Dim processor As New SASamsInterfaceProcessor()
        ' The register is built from the sending subfolder of the given path.
        processor.createPOPTransmissionRegister(WindowsPath(folder))
        ' The names are sorted here only for the comparison; the register's own order is not
        ' checked.
        Assert.Equal({"a.xml", "b.xml", "c.xml"}, processor.getFileNames.OrderBy(Function(f) f))
        ' Each path is the sending-folder path, in Windows form, of the name at the same index.
        Assert.Equal(processor.getFileNames.Select(Function(f) WindowsPath(folder, "sending", f)), processor.getFilePaths)
        ' Built again after the folder was emptied, the register lists nothing.
        For Each name As String In {"b.xml", "a.xml", "c.xml"}
            File.Delete(Path.Combine(folder, "sending", name))
        Next
        ' A rebuilt register replaces both lists instead of adding to them.
        processor.createPOPTransmissionRegister(WindowsPath(folder))
        Assert.Empty(processor.getFileNames)
        Assert.Empty(processor.getFilePaths)
    End Sub

End Class

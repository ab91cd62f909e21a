Imports System.IO
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

' The processor's other public jobs: importing the service's school, learner and educator files
' into a school database, the console test of one feedback file and the POP transmission register.
Public Class ImportTests

    Private Const SchoolSchema As String = "stubs/Jet/SchoolDatabase.sql"
    Private ReadOnly folder As String = NewFolder()

    ' A windows-style path, as the configuration files hold them.
    Shared Function WindowsPath(ByVal ParamArray parts As String()) As String
        Return Path.Combine(parts).Replace("/", "\")
    End Function

    ' Writes a gzip file as the service sends it: a header record (type 1), the records (type 2,
    ' each given as name, value, name, value ...) under the wrapper elements, and the totals.
    Shared Sub WriteFile(ByVal filePath As String, ByVal provinceId As String, ByVal emisNumber As String, ByVal category As String,
                         ByVal wrapper As String, ByVal ParamArray records As String()())
        Dim xmlp As New SASamsInterfaceXMLProcessor()
        xmlp.createDocument()
        Dim root = xmlp.addChildOfRoot("LURITSFeedback")
        Dim header = xmlp.addChildOfChild(xmlp.addChildOfChild(root, "Header"), "Record", "type", "1")
        xmlp.addChildOfChild(header, "ProvinceID", Nothing, Nothing, provinceId)
        xmlp.addChildOfChild(header, "EmisNumber", Nothing, Nothing, emisNumber)
        xmlp.addChildOfChild(header, "TransactionCategoryID", Nothing, Nothing, category)
        Dim parent = root
        For Each name As String In wrapper.Split("/"c)
            parent = xmlp.addChildOfChild(parent, name)
        Next
        For Each fields As String() In records
            Dim record = xmlp.addChildOfChild(parent, "Record", "type", If(category = "3", "3", "2"))
            For i As Integer = 0 To fields.Length - 1 Step 2
                xmlp.addChildOfChild(record, fields(i), Nothing, Nothing, fields(i + 1))
            Next
        Next
        Dim totals = xmlp.addChildOfChild(xmlp.addChildOfChild(root, "SuccessErrorTotals"), "Record", "type", "9")
        xmlp.addChildOfChild(totals, "NumberOfRecords", Nothing, Nothing, CStr(records.Length))
        xmlp.addChildOfChild(totals, "NumberOfSuccesses", Nothing, Nothing, CStr(records.Length))
        xmlp.addChildOfChild(totals, "NumberOfErrors", Nothing, Nothing, "0")
        xmlp.saveDocument(filePath)
    End Sub

    Shared ReadOnly Learners As String()() = {
        New String() {"LearnerNumber", "111111111", "LearnerSurname", "Mokoena", "LearnerName1", "Thabo", "AccessionNo", "L1", "BirthDate", "2013-01-01",
                      "PopulationGroupID", "1", "GenderID", "1", "HomeLanguageID", "5", "LanguageTeachingLearningID", "2", "PreferredLanguageID", "4",
                      "GradeID", "9", "SNEStatusID", "3", "StreetNo", "12", "StreetName", "Main Rd", "PreviousProvinceID", "7", "ImmigrantID", "1"},
        New String() {"LearnerNumber", "222222222", "LearnerSurname", "Smith", "LearnerName1", "Anna", "AccessionNo", "L2", "BirthDate", "2012-02-02",
                      "PopulationGroupID", "4", "GenderID", "2", "HomeLanguageID", "6", "LanguageTeachingLearningID", "9", "PreferredLanguageID", "99",
                      "GradeID", "2", "SNEStatusID", "2", "PreviousProvinceID", "0", "ImmigrantID", "0"}}

    ' Runs the export on the test data, as a caller does first so that the instance knows its
    ' school (500123456, Gauteng = 7), then writes the files into a receiving folder and imports
    ' them into an empty database.
    Function Import(ByVal ParamArray files As Action(Of String)()) As String
        Dim school As String = Path.Combine(folder, "school.mdb")
        MakeDatabase(school, SchoolSchema, "tests/SASAMSInterfaceTests/Data/SchoolData.sql")
        MakeDatabase(Path.Combine(folder, "SASAMSInterfaceControlSchool.mdb"), "001_SASAMSInterfaceVELSANIAPrj/src/SASAMSInterfaceControl.sql")
        Dim target As String = Path.Combine(folder, "import.mdb")
        MakeDatabase(target, SchoolSchema)
        Dim processor As New SASamsInterfaceProcessor()
        processor.createInterfaceFiles(WindowsPath(folder), WindowsPath(school), "Admin", "", WindowsPath(folder, "interface"), "s")

        Dim receiving As String = Path.Combine(folder, "import", "receiving")
        Directory.CreateDirectory(receiving)
        For Each writeFile As Action(Of String) In files
            writeFile(receiving)
        Next
        Assert.Equal("", processor.ImportFeedbackFiles(WindowsPath(target), "Admin", "", WindowsPath(receiving), "s"))
        Return target
    End Function

    <Fact>
    Public Sub SchoolLearnerAndEducatorFilesAreImported()
        Dim target As String = Import(
            Sub(r) WriteFile(Path.Combine(r, "school.xml"), "7", "500123456", "18", "SchoolInformation",
                             New String() {"EmisNumber", "500123456", "StreetNumber", "1", "StreetName", "School Street", "Specialisation", "2", "DoubleShiftSchool", "1",
                                           "InstitutionOwnership", "2", "Section21ID", "1", "TextbooksID", "1", "LowestGrade", "3", "HighestGrade", "9"},
                             New String() {"EmisNumber", "500123457", "Specialisation", "42", "Section21ID", "0", "TextbooksID", "0", "LowestGrade", "1", "HighestGrade", "14"}),
            Sub(r) WriteFile(Path.Combine(r, "learners.xml"), "7", "500123456", "19", "LearnerInformation/LearnerBiographical", Learners),
            Sub(r) WriteFile(Path.Combine(r, "educators.xml"), "7", "500123456", "20", "EducatorInformation",
                             New String() {"educatorNumber", "7501015009082", "luritsEducatorID", "423456789", "EducatorSurname", "Pretorius", "GenderID", "Male",
                                           "PopulationGroupID", "4", "HomeLanguageID", "1", "PostLevelID", "3", "ActualPositionID", "1", "ActingPositionID", "9",
                                           "TeachingLevelID1", "3", "TeachingLevelID2", "5", "REQVQualificationID", "14", "ReasonLeftID", "2", "CauseOfDeathID", "1"},
                             New String() {"educatorNumber", "8002020012084", "EducatorSurname", "Khumalo", "PopulationGroupID", "1", "HomeLanguageID", "10",
                                           "DisabilityStatusID", "3", "NatureAppointmentID", "2", "RemunerationID", "2", "DurationID", "2", "REQVQualificationID", "99"}))

        Assert.Equal("Gauteng|500123456|1 School Street|Church|Y|Private/Independent|21|1|18|1" & vbLf &
                     "Gauteng|500123457| ||N|Public|Non21|0|18|1",
                     QueryDatabase(target, "select ProvincialDep, EmisCode, Address1, Specialisation, DoubleShifts, Ownership, SGBStatus, Textbooks, TSTransactionCategory, TSStatusFlag from General_Info order by SchoolID"))
        Assert.Equal("1|7" & vbLf & "-1|12", QueryDatabase(target, "select LowestGrade, HighestGrade from CycleInfo order by rowid"))

        Assert.Equal("111111111|Mokoena|Thabo|L1|African/Black|Male|4|2|8|7|2|12 Main Rd|Gauteng|Immigrant|3" & vbLf &
                     "222222222|Smith|Anna|L2|White|Female|11|5|13|0|3| ||SA Citizen|3",
                     QueryDatabase(target, "select LuritsNumber, SName, FName, AccessionNo, Race, Gender, HomeLanguage, InstructionLanguage, PreferredLanguage, Grade, LSENStatus, Address1, PreviousSchoolProvince, Citizenship, TSStatusFlag from Learner_Info order by ID"))

        Assert.Equal("7501015009082|423456789|Pretorius|White|Afrikaans|03|Principal|Other|No|Yes|No|Yes|REQV 14 (Matric + *4 years training)|None|1" & vbLf &
                     "8002020012084||Khumalo|African/Black|IsiZulu||||No|No|No|No|Without|Physical|1",
                     QueryDatabase(target, "select IDNumber, LuritsNumber, SName, Race, Homelanguage, PostLevel, Actual, Acting, GradeR, [Primary], Intermediate, [Secondary], Qualification, DisabilityStatus, TSStatusFlag from Educators order by EdID"))
        Assert.Equal("1|Educators|Death|Illness" & vbLf & "2|Educators||",
                     QueryDatabase(target, "select Linkid, Category, Incident, Mortality from Mortality order by rowid"))
    End Sub

End Class

' Builds the XML export of learner biographical details for learners who have ANA final marks, one
' file per batch of at most 1000 learner rows. createLearnerAnaMarksInterface loads the candidate
' learners into the shared ds through BuildSelectCmdForLearnerInfo and getRows. It then walks the
' rows, correcting each one in place and logging problems to writestream. Rows with marks get a
' LearnerInformation section from BuildLearnerInfoXMlSection and PopulateAnaMarksObject. The
' runAgain, runAgainDate, runAgainPosition and setSequenceDate fields carry state between calls,
' so a caller can repeat the method until all rows are exported, each batch under a later file
' name.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports System.ServiceModel
Imports SASAMSInterfaceHelpers

Partial Public Class SASamsInterfaceProcessor



    ''' <summary>
    ''' Each array is created with one element (upper bound 0) that holds Nothing, not as an empty
    ''' array.
    ''' </summary>
    Dim fileNames() As String = New String(0) {}
    Dim filePaths() As String = New String(0) {}

    ''' <summary>
    ''' One list per kind of export record; as instance fields they are reachable from every part of
    ''' this partial class.
    ''' </summary>
    Dim ExtraMuralList As New List(Of LearnerExtraMurals)
    Dim LearnerMovementList As New List(Of LearnerMovement)
    Dim LearnerSubjectList As New List(Of LearnerSubjects)
    Dim MortalityList As New List(Of Mortality)
    Dim LearnerProgressionList As New List(Of LearnerProgression)
    Dim DisciplinaryList As New List(Of DisciplinaryRecords)
    Dim AbsenteeismList As New List(Of LearnerAbsenteeism)
    Dim SBAMarksList As New List(Of LearnerSBAMarks)
    Dim SGBMemberDetailList As New List(Of SGBMemberDetails)
    Dim SchoolGovernanceMembershipList As New List(Of SchoolGovernanceMemberDetails)
    Dim LearnerDetailList As New List(Of LearnerDetails)
    Dim PersonnelDetailList As New List(Of PersonnelDetails)
    Dim GeneralParentDetailsList As New List(Of ParentDetails)
    Dim ParentDetailsList As New List(Of ParentDetails)
    Dim PersonnelLeaveOfAbsenceList As New List(Of PersonnelLeaveOfAbsence)
    Dim LearnerBarriersList As New List(Of LearnerBarriersToLearning)
    Dim LearnersANAMarksList As New List(Of LearnerAnaMarks)

    'This flag is used to ensure that a file is only written for exports that actually contain data 01/2014

    Public Function getDate(ByVal fmt As String) As String

        If fmt Is Nothing Or fmt = "" Then
            fmt = "yyyy/MM/dd HH:mm"
        End If

        Return (Format(Date.Now, fmt))

    End Function
    ' this builds the main part of the xml
    Private Sub createLearnerAnaMarksInterface(ByVal transactionCategoryId As String)

        Dim processingTime = DateTime.Now
        Dim folderName As String
        Dim dailyTime As String
        Dim myCounter As String
        Dim dataFound As Boolean
        Dim currentYear As String = Format(Date.Now, "yyyy")

        If runAgainDate Then
            ' On a follow-up run, the file name uses the next minute, so it differs from the file
            ' just written in the current minute. If that minute is not past setSequenceDate's
            ' minute, setSequenceDate moves one minute on instead. For example, with setSequenceDate
            ' at 10:16 and the clock at 10:15, the name gets 20xx..._1017. setSequenceDate keeps the
            ' minute of the last name, so each further batch gets a later name.
            If Format(Date.Now.AddMinutes(1), "HHmm") <= Format(setSequenceDate, "HHmm") Then
                setSequenceDate = setSequenceDate.AddMinutes(1)
                dailyTime = Format(setSequenceDate, "yyyyMMdd_HHmm")
            Else
                setSequenceDate = Date.Now.AddMinutes(1)
                dailyTime = Format(setSequenceDate, "yyyyMMdd_HHmm")
            End If
            runAgainDate = False
        Else
            ' A first run records its own minute in setSequenceDate, so a follow-up run in the
            ' same minute can move past it.
            setSequenceDate = Date.Now
            dailyTime = getDate("yyyyMMdd_HHmm")
        End If

        myCounter = Format(DateTime.Now, "yyyy-MM-dd")
        folderName = ""

        Dim moduleName = "SASAMSInterfaceProcessor"
        dataFound = False

        ' The root element is added before the query runs, so it exists even when no rows are
        ' found and fileName ends up Nothing.
        rootNode = xmlp.addChildOfRoot("LearnerANAMarks", "xmlns", "urn:learnerANA-schema", Nothing)
        ' begin header segment
        getRows(BuildSelectCmdForLearnerInfo)
        If ds.Tables(0).Rows.Count > 0 Then
            _dataFoundForExport = True
            headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)
            ' For example, with transactionCategoryId "30" the name is SASAMSInterface_, then
            ' emisNumber, then _Tx30_, then dailyTime and .xml.
            fileName = "SASAMSInterface_" + emisNumber + "_Tx" + transactionCategoryId + "_" + dailyTime + ".xml"

            Dim j As Integer = 0
            Dim counter As Integer = 0 ' used to build the first info segment
            Dim xcounter As Integer = 0 ' used to itinerate through the dataset
            Dim learnerCnt As Integer = 0 ' count the no of learners xml is creared for

            ' counter counts rows handled in this call, j counts learners actually written, and
            ' xcounter is the row index in ds.
            While xcounter < ds.Tables(0).Rows.Count
                ' the next line is used to continue the processing from the position that it found
                ' itinerating then one until it gets to the error record. If the control >=1000
                ' that is when the code will exit, save the record and run again

                If runAgainPosition <> -1 Then
                    If xcounter <= runAgainPosition Then
                        xcounter += 1
                        Continue While
                    Else
                        runAgainPosition += 1
                    End If
                Else
                    runAgainPosition += 1
                End If
                ' counter rises for every resumed row, including those later skipped for having no
                ' marks, so the 1000 limit applies to rows examined, not learners written.
                counter += 1 ' counter is used within 1000 registers
                ' The correction runs before the marks check, so its log lines are written even
                ' for learners who end up without a section.
                CorrectANALearnerRow(xcounter)

                ' dataFound becomes True as soon as any row is examined, so a batch in which no
                ' learner had marks is still finalized with j = 0.
                dataFound = True
                If Not AnaMarksForCurrentLearner(xcounter, transactionCategoryId) Then
                    xcounter += 1
                    Continue While
                Else
                    j += 1 ' to build the first information segment
                End If

                BuildLearnerInfoXMlSection(xcounter)
                ' UpdateControlFields runs only for learners whose section was built.
                UpdateControlFields(transactionCategoryId, xcounter)

                xcounter += 1
                If counter < 1000 Then
                    Continue While
                Else ' when counderX goes to 1000 and the records ia not completed
                    ' If the 1000th row was also the last one, no further run is needed, so the
                    ' run-again flags stay unset.
                    If xcounter >= ds.Tables(0).Rows.Count Then
                        Exit While
                    End If
                    runAgain = True
                    runAgainDate = True
                    Exit While
                End If
            End While

            ' dataFound stays False only when every row was skipped as already handled. An example
            ' is a follow-up call whose runAgainPosition is already past the end; then no file is
            ' named.
            If Not dataFound Then
                fileName = Nothing
                Exit Sub
            End If
            FinalizeANAXMLInterface(transactionCategoryId, j)

        Else
            fileName = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Selects Learner_Info rows whose TSStatusFlag is 2 or 3 and whose id appears as a LearnerId
    ''' in Ana2012FinalMarks. The marks row must also have status 2 or 3, TSTransactionCategory 30,
    ''' and a DataYear equal to the current four-digit year. The result is also stored in the shared
    ''' sql field.
    ''' </summary>
    Public Function BuildSelectCmdForLearnerInfo() As String
        Dim currentYear As String = Format(Date.Now, "yyyy")

        sql = "select * from Learner_Info "
        'These are the learners learner information is sent
        sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3)"
        sql = sql & " and id in ( SELECT distinct(LearnerId) from Ana2012FinalMarks "
        sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3) and TSTransactionCategory= 30 "
        sql = sql & " and DataYear='" & currentYear & "')"

        BuildSelectCmdForLearnerInfo = sql

    End Function
    ''' <summary>
    ''' Corrects one ds row before export: registration date, then birth date, then ID number. The
    ''' birth date is computed before the ID check because CorrectIDNumber compares it with the ID's
    ''' first six digits.
    ''' </summary>
    Private Sub CorrectANALearnerRow(ByVal rowIndex As Integer)
        Dim firstName As String
        Dim fullName As String
        Dim columnvalue As Object

        ' The name built here, FName then a space then SName, is used only in log messages. A null
        ' SName leaves just FName; a null FName with SName "Smith" gives " Smith".
        columnvalue = ds.Tables(0).Rows(rowIndex).Item("FName")
        If columnvalue Is Nothing Or columnvalue Is DBNull.Value Then
            firstName = ""
        Else
            firstName = columnvalue
        End If
        columnvalue = ds.Tables(0).Rows(rowIndex).Item("SName")
        If columnvalue Is Nothing Or columnvalue Is DBNull.Value Then
            firstName = "" + firstName
        Else
            firstName = firstName + " " & columnvalue
        End If
        fullName = firstName
        CorrectLearnerRegistrationDate(rowIndex, columnvalue, fullName)
        'DateOfBirth can stay
        Dim birthdate As String = CorrectDateOfBirth(rowIndex, fullName)
        CorrectIDNumber(rowIndex, fullName, birthdate)
    End Sub

    ''' <summary>
    ''' columnValue is received ByVal and reassigned at once to the TheDate value, so the argument
    ''' passed in has no effect. A value is kept only if it is 10 characters long with a slash or
    ''' hyphen at positions 4 and 7. A hyphenated value is kept unchanged but logged. Any other
    ''' non-blank value, or a blank one, is logged and set to an empty string.
    ''' </summary>
    Private Sub CorrectLearnerRegistrationDate(ByVal rowIndex As Integer, ByVal columnValue As Object, ByVal learnerName As String)
        Dim learnerRegDate As String
        Dim adjustedRegDate As String

        columnValue = ds.Tables(0).Rows(rowIndex).Item("TheDate")
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            learnerRegDate = ""
        Else
            learnerRegDate = columnValue.ToString.Trim
        End If
        If Not learnerRegDate.Equals("") Then
            If learnerRegDate.Length = 10 And (learnerRegDate.IndexOf("/", 0) = 4 Or learnerRegDate.IndexOf("-", 0) = 4) And (learnerRegDate.IndexOf("/", 5) = 7 Or learnerRegDate.IndexOf("-", 5) = 7) And (learnerRegDate.LastIndexOf("/") = 7 Or learnerRegDate.LastIndexOf("-") = 7) Then
                adjustedRegDate = learnerRegDate
                ds.Tables(0).Rows(rowIndex).Item("TheDate") = adjustedRegDate
                If learnerRegDate.IndexOf("-") <> -1 Then
                    writestream.WriteLine("ADJUSTED FOR UPLOAD The learner registration date '" & columnValue & "' is invalid: Replace -s with /s (learner name = " & learnerName & ")")
                End If
            Else 'if date can not be converted to a slash date so get row to fail
                writestream.WriteLine("ADJUSTED FOR UPLOAD The learner registration date '" & columnValue & "' is invalid: Readjust to a valid date (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex).Item("TheDate") = ""
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The learner registration date  is blank: Readjust to a valid date (learner name = " & learnerName & ")")
            ds.Tables(0).Rows(rowIndex).Item("TheDate") = ""
        End If
    End Sub
    ''' <summary>
    ''' Returns the birth date for comparison with an ID prefix. An 8-character value is written
    ''' back trimmed, and its last six characters are returned, dropping the first two. A value of
    ''' any other length is logged and returned whole. A blank value is logged and returned as an
    ''' empty string.
    ''' </summary>
    Private Function CorrectDateOfBirth(ByVal rowIndex As Integer, ByVal learnerName As String) As String
        Dim columnValue As Object = ds.Tables(0).Rows(rowIndex).Item("BirthDate")
        Dim birthDate As String

        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            birthDate = ""
        Else
            birthDate = columnValue.ToString.Trim
        End If

        If Not birthDate.Equals("") Then 'is not an empty date
            If birthDate.Length = 8 Then
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = birthDate
                CorrectDateOfBirth = birthDate.Substring(2)
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The learner birth date '" & columnValue & "' is invalid: Readjust to a valid date (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = birthDate
                CorrectDateOfBirth = birthDate
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The learner birth date  is blank: Readjust to a valid date (learner name = " & learnerName & ")")
            ds.Tables(0).Rows(rowIndex).Item("BirthDate") = ""
            CorrectDateOfBirth = ""
        End If
    End Function
    ''' <summary>
    ''' Strips spaces, hyphens, slashes, dots and underscores from IDNo, logging when any were
    ''' present. The stripped value is written back only when citizenship starts with "SA" and
    ''' isValidNationalId accepts it. Then its first six characters must equal learnerBirthDate, or
    ''' a warning is logged. An SA number that fails validation is blanked. For other citizenships
    ''' the row keeps its original IDNo.
    ''' </summary>
    Private Sub CorrectIDNumber(ByVal rowIndex As Integer, ByVal learnerName As String, ByVal learnerBirthDate As String)
        Dim citizenShip As String
        Dim columnValue As Object
        Dim idNumber As String

        citizenShip = GetItemValue(rowIndex, "Citizenship")

        columnValue = ds.Tables(0).Rows(rowIndex).Item("IDNo")
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            idNumber = ""
        Else
            idNumber = columnValue.ToString.Trim
            If idNumber.Contains(" ") Or idNumber.Contains("-") Or idNumber.Contains("/") Or idNumber.Contains(".") Or idNumber.Contains("_") Then
                idNumber = idNumber.Replace(" ", "")
                idNumber = idNumber.Replace("-", "")
                idNumber = idNumber.Replace("/", "")
                idNumber = idNumber.Replace(".", "")
                idNumber = idNumber.Replace("_", "")
                writestream.WriteLine("ADJUSTED FOR UPLOAD Removed separators from national ID number '" + columnValue.ToString.Trim + "' where appropriate: Readjust without ' ', '-', '/', '.', '_' (learner name = " & learnerName & ")")
            End If
        End If
        Dim learnerInfBirthdate As String = ""
        ' The Length > 1 test keeps Substring(0, 2) from failing on one-character or empty
        ' citizenship values.
        If Not idNumber.Equals("") AndAlso citizenShip.Length > 1 Then
            If citizenShip.Substring(0, 2) = "SA" Then
                If isValidNationalId(idNumber) = True Then
                    learnerInfBirthdate = idNumber.Substring(0, 6)
                    ds.Tables(0).Rows(rowIndex).Item("IDNo") = idNumber
                    If learnerBirthDate <> learnerInfBirthdate Then
                        writestream.WriteLine("WARNING FOR SA-SAMS The SA national ID number '" & idNumber & "' does not match the birth date '" & learnerBirthDate & "' (without century): Readjust to valid ID and/or birth date values (learner name = " & learnerName & ")")
                    End If
                Else
                    writestream.WriteLine("ADJUSTED FOR UPLOAD The SA national ID number '" & columnValue & "' is invalid: Readjust to a valid value (learner name = " & learnerName & ")")
                    ds.Tables(0).Rows(rowIndex).Item("IDNo") = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one LearnerInformation element under rootNode, containing LearnerBiographical and
    ''' then a Record of type 2. Child elements are added in a fixed order from the values of
    ''' PopulateAnaMarksObject. BuildAnaMarksXML then adds that learner's marks.
    ''' </summary>
    Public Sub BuildLearnerInfoXMlSection(ByVal rowIndex As Integer)
        Dim currentYear As String = Format(Date.Now, "yyyy")
        Dim anaMarksObject = New LearnerAnaMarks()

        anaMarksObject = PopulateAnaMarksObject(rowIndex)
        topLayoutNode0 = xmlp.addChildOfChild(rootNode, "LearnerInformation", Nothing, Nothing, Nothing)
        topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "LearnerBiographical", Nothing, Nothing, Nothing)
        topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerNumber", Nothing, Nothing, anaMarksObject.LearnerNumber)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Year", Nothing, Nothing, currentYear)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerSurname", Nothing, Nothing, anaMarksObject.LearnerSurname)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerName1", Nothing, Nothing, anaMarksObject.LearnerName1)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerName2", Nothing, Nothing, anaMarksObject.LearnerName2)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerName3", Nothing, Nothing, anaMarksObject.LearnerName3)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ImmigrantID", Nothing, Nothing, anaMarksObject.ImmigrantID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NationalIDNo", Nothing, Nothing, anaMarksObject.NationalIDNo)

        ' encryptXML is called right after NationalIDNo is added and before any later element,
        ' with "lurits" as the second argument.
        xmlp.encryptXML("NationalIDNo", "lurits")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BirthDate", Nothing, Nothing, anaMarksObject.BirthDate)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PopulationGroupID", Nothing, Nothing, anaMarksObject.PopulationGroupID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GenderID", Nothing, Nothing, anaMarksObject.GenderID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BarriersToLearningID", Nothing, Nothing, anaMarksObject.BarriersToLearningID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HomeLanguageID", Nothing, Nothing, anaMarksObject.HomeLanguageID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherHomeLanguage", Nothing, Nothing, anaMarksObject.OtherHomeLanguage)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LanguageTeachingLearningID", Nothing, Nothing, anaMarksObject.LanguageTeachingLearningID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherTeachingLanguage", Nothing, Nothing, anaMarksObject.OtherTeachingLanguage)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DateRegistered", Nothing, Nothing, anaMarksObject.DateRegistered)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AccessionNo", Nothing, Nothing, anaMarksObject.AccessionNo)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GradeID", Nothing, Nothing, anaMarksObject.GradeID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Class", Nothing, Nothing, anaMarksObject.ClassName)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SNEStatusID", Nothing, Nothing, anaMarksObject.SNEStatusID)

        BuildAnaMarksXML(anaMarksObject.LearnerID, anaMarksObject.LearnerNumber)

    End Sub
    '<NationalIDNo encryption="lurits">---</NationalIDNo>
    Public Function GetItemValue(ByVal rowIndex As Integer, ByVal item As String) As String
        Dim columnvalue = ds.Tables(0).Rows(rowIndex).Item(item)
        GetItemValue = IIf((columnvalue Is Nothing Or columnvalue Is DBNull.Value), "", columnvalue.ToString.Trim)
        Return GetItemValue
    End Function
    ''' <summary>
    ''' Copies one ds row into a LearnerAnaMarks, turning raw column values into export codes
    ''' through the mapping functions below. A LuritsNumber of "0" becomes empty. GetClassName runs
    ''' its own query but restores ds afterwards, so the SNE status read after it still comes from
    ''' the same learner row.
    ''' </summary>
    Public Function PopulateAnaMarksObject(ByVal rowindex As Integer) As LearnerAnaMarks
        Dim anaMarksObject As New LearnerAnaMarks
        anaMarksObject.LearnerID = GetItemValue(rowindex, "ID")
        Dim learnerNo = GetItemValue(rowindex, "LuritsNumber")
        anaMarksObject.LearnerNumber = IIf(String.Equals(learnerNo.Trim, "0"), String.Empty, learnerNo)
        anaMarksObject.LearnerSurname = GetItemValue(rowindex, "SName")
        anaMarksObject.LearnerName1 = GetItemValue(rowindex, "FName")
        anaMarksObject.LearnerName2 = GetItemValue(rowindex, "SecondName")
        anaMarksObject.LearnerName3 = GetItemValue(rowindex, "ThirdName")
        anaMarksObject.ImmigrantID = getCitizenship(GetItemValue(rowindex, "Citizenship"))
        anaMarksObject.NationalIDNo = GetItemValue(rowindex, "IDNo")
        anaMarksObject.BirthDate = removeInvalidCharacters(GetItemValue(rowindex, "BirthDate"))
        anaMarksObject.PopulationGroupID = GetRaceId(GetItemValue(rowindex, "Race"))
        anaMarksObject.GenderID = GetGenderId(GetItemValue(rowindex, "Gender"))
        anaMarksObject.BarriersToLearningID = GetItemValue(rowindex, "LSENDisabilities")
        anaMarksObject.HomeLanguageID = GethomeLanguage(GetItemValue(rowindex, "HomeLanguage"))
        anaMarksObject.OtherHomeLanguage = GetItemValue(rowindex, "OtherHomeLanguage")
        anaMarksObject.LanguageTeachingLearningID = GetLanguageTeaching(GetItemValue(rowindex, "InstructionLanguage"))
        anaMarksObject.OtherTeachingLanguage = GetItemValue(rowindex, "OtherTeachingLanguage")
        anaMarksObject.DateRegistered = removeInvalidCharacters(GetItemValue(rowindex, "TheDate"))
        anaMarksObject.AccessionNo = GetItemValue(rowindex, "AccessionNo")
        anaMarksObject.GradeID = GetLearnerGrade(GetItemValue(rowindex, "Grade"))
        anaMarksObject.ClassID = GetItemValue(rowindex, "Class")
        anaMarksObject.ClassName = GetClassName(, anaMarksObject.ClassID)
        anaMarksObject.SNEStatusID = GetSNEStatus(GetItemValue(rowindex, "LSENStatus"))
        Return anaMarksObject
    End Function
    ''' <summary>
    ''' Only the exact, case-sensitive text "Immigrant" maps to "1"; every other value, including
    ''' empty, maps to "0".
    ''' </summary>
    Public Function getCitizenship(ByVal Value As String) As String
        Select Case Value
            Case "Immigrant"
                Return "1"
            Case Else
                Return "0"
        End Select
    End Function
    ''' <summary>
    ''' Trims the value and removes spaces, hyphens and slashes; for example, "12-34 56" becomes
    ''' "123456". An empty or all-blank value returns an empty string.
    ''' </summary>
    Public Function removeInvalidCharacters(ByVal Value As String) As String
        Dim modifiedValue = Value.Trim
        If modifiedValue <> "" Then
            modifiedValue = modifiedValue.ToString.Trim.Replace(" ", "")
            modifiedValue = modifiedValue.ToString.Trim.Replace("-", "")
            modifiedValue = modifiedValue.Replace("/", "")
        End If
        Return modifiedValue
    End Function
    Public Function GetRaceId(ByVal Value As String) As String
        Return SASAMSInterfaceHelpers.RaceHelper.GetRaceID(Value)
    End Function
    ''' <summary>
    ''' The match ignores case; any value other than male or female, including empty, gives an empty
    ''' string.
    ''' </summary>
    Public Function GetGenderId(ByVal Value As String) As String
        Select Case Value.ToLower
            Case "male"
                Return "1"
            Case "female"
                Return "2"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Val reads the leading number of the text, so empty or non-numeric input gives 0 and falls to
    ''' the default "13". Codes 1 to 3, 12 and 13 keep their value, while the others are remapped;
    ''' for example, 4 becomes "5" and 8 becomes "4".
    ''' </summary>
    Public Function GethomeLanguage(ByVal HomeLanguageID As String) As String
        Dim level = HomeLanguageID
        Select Case Val(level)
            Case 1
                HomeLanguageID = "1"
            Case 2
                HomeLanguageID = "2"
            Case 3
                HomeLanguageID = "3"
            Case 4
                HomeLanguageID = "5"
            Case 5
                HomeLanguageID = "9"
            Case 6
                HomeLanguageID = "10"
            Case 7
                HomeLanguageID = "11"
            Case 8
                HomeLanguageID = "4"
            Case 9
                HomeLanguageID = "8"
            Case 10
                HomeLanguageID = "7"
            Case 11
                HomeLanguageID = "6"
            Case 12
                HomeLanguageID = "12"
            Case 13
                HomeLanguageID = "13"
            Case Else
                HomeLanguageID = "13"
        End Select
        Return HomeLanguageID
    End Function
    ''' <summary>
    ''' Uses the same table as GethomeLanguage; for example, 5 becomes "9" and 11 becomes "6".
    ''' Unknown or non-numeric input gives "13".
    ''' </summary>
    Public Function GetLanguageTeaching(ByVal LanguageTeachingLearningID As String) As String
        Dim level = LanguageTeachingLearningID
        Select Case Val(level)
            Case 1
                LanguageTeachingLearningID = "1"
            Case 2
                LanguageTeachingLearningID = "2"
            Case 3
                LanguageTeachingLearningID = "3"
            Case 4
                LanguageTeachingLearningID = "5"
            Case 5
                LanguageTeachingLearningID = "9"
            Case 6
                LanguageTeachingLearningID = "10"
            Case 7
                LanguageTeachingLearningID = "11"
            Case 8
                LanguageTeachingLearningID = "4"
            Case 9
                LanguageTeachingLearningID = "8"
            Case 10
                LanguageTeachingLearningID = "7"
            Case 11
                LanguageTeachingLearningID = "6"
            Case 12
                LanguageTeachingLearningID = "12"
            Case 13
                LanguageTeachingLearningID = "13"
            Case Else
                LanguageTeachingLearningID = "13"
        End Select
        Return LanguageTeachingLearningID
    End Function
    ''' <summary>
    ''' Shifts the grade up by two, so -1 becomes "1", 0 becomes "2" and 12 becomes "14". Values
    ''' outside -1 to 12 give an empty string. The string from GetItemValue is converted implicitly
    ''' to Integer on the call.
    ''' </summary>
    Public Function GetLearnerGrade(ByVal gradeId As Integer) As String
        Dim level As String
        Select Case gradeId
            Case -1
                level = "1"
            Case 0
                level = "2"
            Case 1
                level = "3"
            Case 2
                level = "4"
            Case 3
                level = "5"
            Case 4
                level = "6"
            Case 5
                level = "7"
            Case 6
                level = "8"
            Case 7
                level = "9"
            Case 8
                level = "10"
            Case 9
                level = "11"
            Case 10
                level = "12"
            Case 11
                level = "13"
            Case 12
                level = "14"
            Case Else
                level = ""
        End Select
        GetLearnerGrade = level
    End Function
    ''' <summary>
    ''' Looks up the class name for classID in the Classes table. ds is saved in dsPrevious because
    ''' getRows replaces it, and it is restored before returning so the caller's row indexes stay
    ''' valid. A classID that fails to parse becomes 0 in the query.
    ''' </summary>
    Public Function GetClassName(Optional ByVal rowIndex1 As Integer = 0, Optional ByVal classID As String = "") As Object
        dsPrevious = ds
        'Java populates the list box and selects matching classID (as listbox value has all the information in it concatenated)
        Dim classNumber As Long
        Long.TryParse(classID, classNumber)
        sql = " select * from Classes where ClassId = " & classNumber
        getRows(sql)
        ' The rowIndex1 argument is always overridden, so only the first matching class row is
        ' read, and no match gives an empty string.
        rowIndex1 = 0
        If rowIndex1 < ds.Tables(0).Rows.Count Then
            GetClassName = GetItemValue(rowIndex1, "ClassName")
        Else
            GetClassName = ""
        End If
        ds = dsPrevious
    End Function
    ''' <summary>
    ''' A null input is treated as "1". Codes 2 and 3 swap, 18 becomes "24" and 19 becomes "25".
    ''' Code 4 keeps its value, and every other value, including non-numeric text that Val reads as
    ''' 0, gives "1".
    ''' </summary>
    Public Function GetSNEStatus(ByVal SNEStatusID As Object) As String
        If SNEStatusID Is Nothing Or SNEStatusID Is DBNull.Value Then
            SNEStatusID = "1"
        End If
        Dim level = SNEStatusID
        Select Case Val(level)
            Case 1
                SNEStatusID = "1"
            Case 2
                SNEStatusID = "3"
            Case 3
                SNEStatusID = "2"
            Case 4
                SNEStatusID = "4"
            Case 18
                SNEStatusID = "24"
            Case 19
                SNEStatusID = "25"
            Case Else
                SNEStatusID = "1"
        End Select
        Return SNEStatusID
    End Function

End Class

' Helpers for the SASamsInterfaceProcessor class that turn one row of source data into XML
' elements for the export. Row values come from GetItemValue(rowIndex, column), are converted to
' codes by the lookup functions here, and are appended with xmlp.addChildOfChild. Most elements go
' under the shared topLayoutNode1, and nextLayoutNode1 is overwritten on each call, so
' topLayoutNode1 must already point at the right parent record before any of these subs runs.
' Membership records go under topLayoutNode0 instead, and ClearItems empties the shared lists that
' such loops read, such as SchoolGovernanceMembershipList.
Imports System.IO


Partial Public Class SASamsInterfaceProcessor


    ''' <summary>
    ''' Populates the default complainant name details 
    ''' </summary>
    Private Sub DefaultComplainantParentDetails(ByVal rowIndex As Integer, ByVal incidentType As String)
        ' Writes name, surname, grade and an empty national ID for an incident party; incidentType
        ' "comp" selects the Complainant elements and Comp columns, and any other value selects
        ' Perpetrator and Perp.
        Dim defaultName As String
        Dim defaultSurname As String
        Dim whoType As String
        If (incidentType = "comp") Then
            whoType = "Complainant"
        Else
            whoType = "Perpetrator"
        End If
        ' IIf evaluates both branches, so both the Comp and Perp columns are read for every row;
        ' only the chosen one is kept.
        defaultName = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        defaultName = GetComplainantName(defaultName)
        ' The surname comes from the same name column as the first name; GetComplainantName and
        ' GetComplainantSurname each extract their own part of that one value.
        defaultSurname = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        defaultSurname = GetComplainantSurname(defaultSurname)


        Dim gradeID As String = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompGrade"), GetItemValue(rowIndex, "PerpGrade"))
        ' A blank grade is written as it is; only a non-blank grade is converted with GetGradeID.
        If Not String.IsNullOrWhiteSpace(gradeID) Then
            gradeID = GetGradeID(gradeID)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "Name", Nothing, Nothing, defaultName)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "Surname", Nothing, Nothing, defaultSurname)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "GradeID", Nothing, Nothing, gradeID)
        ' The national ID element is always written empty in this variant.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "NationalIDNo", Nothing, Nothing, "")
        ' Runs after the NationalIDNo element has been added, and names that element by the same
        ' whoType prefix.
        xmlp.encryptXML(whoType & "NationalIDNo", "YOUR_ENCRYPTION_PASSWORD")
    End Sub

    ''' <summary>
    ''' Variant of DefaultComplainantParentDetails for personnel: the name and surname are derived
    ''' the same way, but GradeID and NationalIDNo are always written empty.
    ''' </summary>
    Private Sub DefaultComplainantPersonnelDetails(ByVal rowIndex As Integer, ByVal incidentType As String)
        Dim defaultName As String
        Dim defaultSurname As String
        Dim whoType As String
        If (incidentType = "comp") Then
            whoType = "Complainant"
        Else
            whoType = "Perpetrator"
        End If
        defaultName = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        defaultName = GetComplainantName(defaultName)
        defaultSurname = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        defaultSurname = GetComplainantSurname(defaultSurname)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "Name", Nothing, Nothing, defaultName)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "Surname", Nothing, Nothing, defaultSurname)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "GradeID", Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "NationalIDNo", Nothing, Nothing, "")
        xmlp.encryptXML(whoType & "NationalIDNo", "YOUR_ENCRYPTION_PASSWORD")
    End Sub

    ''' <summary>
    ''' Variant for other parties: the name is parsed with GetOtherComplainantName, the surname is
    ''' left empty, and the national ID is taken from the same name column rather than left blank.
    ''' </summary>
    Private Sub DefaultComplainantOtherDetails(ByVal rowIndex As Integer, ByVal incidentType As String)
        Dim idNumber As String
        Dim defaultName As String
        Dim whoType As String
        If (incidentType = "comp") Then
            whoType = "Complainant"
        Else
            whoType = "Perpetrator"
        End If
        defaultName = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        defaultName = GetOtherComplainantName(defaultName)

        ' The ID number is not a separate column; it is cut out of the name column by
        ' GetOtherComplainantIDNumber.
        idNumber = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompName"), GetItemValue(rowIndex, "PerpName"))
        idNumber = GetOtherComplainantIDNumber(idNumber)


        Dim gradeID As String = IIf(incidentType = "comp", GetItemValue(rowIndex, "CompGrade"), GetItemValue(rowIndex, "PerpGrade"))
        If Not String.IsNullOrWhiteSpace(gradeID) Then
            gradeID = GetGradeID(gradeID)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "Name", Nothing, Nothing, defaultName)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "Surname", Nothing, Nothing, "")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "GradeID", Nothing, Nothing, gradeID)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, whoType & "NationalIDNo", Nothing, Nothing, idNumber)
        xmlp.encryptXML(whoType & "NationalIDNo", "YOUR_ENCRYPTION_PASSWORD")
    End Sub

    ''' <summary>
    ''' Returns the text after the first colon, for example "abc:123" gives "123". With no colon,
    ''' IndexOf gives -1, so Substring(0) returns the whole string; an empty string is returned
    ''' unchanged.
    ''' </summary>
    Private Function GetOtherComplainantIDNumber(ByVal complainantIDNumber As String) As String
        Dim senName As String
        If (complainantIDNumber.Length > 0) Then
            Dim findDot As Integer = complainantIDNumber.IndexOf(":")
            senName = complainantIDNumber.Substring(findDot + 1)
            complainantIDNumber = senName
        End If
        Return complainantIDNumber
    End Function

    ''' <summary>
    ''' Adds one MembershipInformation record under topLayoutNode0 for each governance membership
    ''' whose MemberID equals the row's MemberID, so a member may get zero, one or several records.
    ''' </summary>
    Private Sub CreateMembershipsNodes(ByVal rowIndex As Integer, ByVal typeOfMemberID As Integer)
        Dim columnValue As Object
        ' Year is taken from the current clock at export time, not from the membership data.
        Dim year As String = Format(DateTime.Now, "yyyy")
        Dim memberId As String = GetItemValue(rowIndex, "MemberID")
        For Each memberDetail As SchoolGovernanceMemberDetails In SchoolGovernanceMembershipList
            If (memberId <> memberDetail.MemberID) Then
                Continue For
            End If
            ' topLayoutNode3 is first set to the new MembershipInformation element and then to its
            ' Record child, so all the fields below are nested inside Record.
            topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "MembershipInformation", Nothing, Nothing, Nothing)
            topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, year)
            columnValue = memberDetail.GovType
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "GovernanceType", Nothing, Nothing, columnValue)
            columnValue = memberDetail.DateElected
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DateElected", Nothing, Nothing, columnValue)
            columnValue = memberDetail.Capacity
            ' Capacity is stored as text and converted to an ID by GetCapacityID before it is
            ' written.
            columnValue = GetCapacityID(columnValue)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGMCapacityID", Nothing, Nothing, columnValue)
            columnValue = memberDetail.MembershipStatus
            ' Status "A", in any case, becomes 1; every other value, including blank, becomes 2.
            columnValue = IIf(columnValue.ToString.Equals("A", StringComparison.InvariantCultureIgnoreCase), 1, 2)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGMStatusID", Nothing, Nothing, columnValue)
            columnValue = memberDetail.EdLevel
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LevelOfEducationID", Nothing, Nothing, columnValue)
            columnValue = memberDetail.TermEnds
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGMTermEnds", Nothing, Nothing, columnValue)
            columnValue = memberDetail.DateResigned
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGMDateResigned", Nothing, Nothing, columnValue)
        Next
    End Sub


    ''' <summary>
    ''' Empties every collected list so data from a previous run does not leak into the next export;
    ''' loops such as CreateMembershipsNodes read these lists.
    ''' </summary>
    Private Sub ClearItems()
        LearnerBarriersList.Clear()
        ExtraMuralList.Clear()
        LearnerMovementList.Clear()
        MortalityList.Clear()
        PersonnelLeaveOfAbsenceList.Clear()
        LearnerSubjectList.Clear()
        LearnerProgressionList.Clear()
        DisciplinaryList.Clear()
        AbsenteeismList.Clear()
        SBAMarksList.Clear()
        ParentDetailsList.Clear()
        SGBMemberDetailList.Clear()
        SchoolGovernanceMembershipList.Clear()
        LearnerDetailList.Clear()
        PersonnelDetailList.Clear()
        GeneralParentDetailsList.Clear()
        LearnersANAMarksList.Clear()
    End Sub

    ''' <summary>
    ''' Maps the source value to the target code: "0" becomes "4", while "1", "2" and "3" stay the
    ''' same, and any other value becomes "5".
    ''' </summary>
    Private Function GetOrphanID(ByVal columnValue As Object) As Object
        Select Case columnValue
            Case "0"
                Return "4"
            Case "1"
                Return "1"
            Case "2"
                Return "2"
            Case "3"
                Return "3"
        End Select
        Return "5"
    End Function

    ''' <summary>
    ''' Writes the learner's previous school block. The placement code decides how province and
    ''' country are filled, and the remaining fields are copied from the row.
    ''' </summary>
    Private Sub CreateLearnerPreviousEnrolment(ByVal rowIndex As Integer)
        Dim columnValue As Object
        columnValue = GetItemValue(rowIndex, "PreviousPlacementofSchool")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousPlacementofSchoolID", Nothing, Nothing, columnValue)
        ' Placement "5": province is "0" and the country is taken from the PreviousSchoolProvince
        ' column.
        If (columnValue = "5") Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousProvinceID", Nothing, Nothing, "0")
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolCountry", Nothing, Nothing, GetItemValue(rowIndex, "PreviousSchoolProvince"))
        ElseIf (columnValue = "2") Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousProvinceID", Nothing, Nothing, "0")
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolCountry", Nothing, Nothing, "")
        Else
            ' Any other placement converts PreviousSchoolProvince to an ID with GetProvinceId and
            ' leaves the country blank.
            columnValue = GetProvinceId(GetItemValue(rowIndex, "PreviousSchoolProvince"))
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousProvinceID", Nothing, Nothing, columnValue)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolCountry", Nothing, Nothing, "")
        End If

        ' Each of the following school values is passed through GetProvinceId before it is
        ' written.
        columnValue = GetProvinceId(GetItemValue(rowIndex, "PreviousSchool"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolName", Nothing, Nothing, columnValue)

        columnValue = GetProvinceId(GetItemValue(rowIndex, "SchoolAddress1"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolAddress1", Nothing, Nothing, columnValue)
        columnValue = GetProvinceId(GetItemValue(rowIndex, "SchoolAddress2"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolAddress2", Nothing, Nothing, columnValue)
        columnValue = GetProvinceId(GetItemValue(rowIndex, "SchoolAddress3"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolAddress3", Nothing, Nothing, columnValue)
        columnValue = GetProvinceId(GetItemValue(rowIndex, "SchoolCode"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolCode", Nothing, Nothing, columnValue)
        ' PreviousSchoolYear is always written empty.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreviousSchoolYear", Nothing, Nothing, "")
    End Sub

    ''' <summary>
    ''' Maps a leave description to a code from "1" to "16", or "99" when nothing matches. The
    ''' Equals tests ignore case, but Contains is case-sensitive, and the branches are tried in
    ''' order, so the first match wins.
    ''' </summary>
    Private Function GetLeaveTypeID(ByVal leaveType As String) As Object
        If String.Equals(leaveType, "Adoption Leave", StringComparison.CurrentCultureIgnoreCase) Then
            Return "1"
        ElseIf String.Equals(leaveType, "Annual Leave", StringComparison.CurrentCultureIgnoreCase) Or String.Equals(leaveType, "Annual", StringComparison.CurrentCultureIgnoreCase) Then
            Return "2"
        ElseIf String.Equals(leaveType, "Family Responsibility Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Family Responsibility") Then
            Return "3"
        ElseIf String.Equals(leaveType, "Incapacity Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Incapacity") Then
            Return "4"
        ElseIf String.Equals(leaveType, "Maternity Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Maternity") Then
            Return "5"
        ElseIf String.Equals(leaveType, "Occupational Injury", StringComparison.CurrentCultureIgnoreCase) Then
            Return "6"
        ElseIf String.Equals(leaveType, "Office bearers/shop stewards Leave", StringComparison.CurrentCultureIgnoreCase) Then
            Return "7"
        ElseIf String.Equals(leaveType, "Sick Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Sick") Then
            Return "8"
        ElseIf String.Equals(leaveType, "Special Leave", StringComparison.CurrentCultureIgnoreCase) Then
            Return "9"
        ElseIf String.Equals(leaveType, "Special Leave: Court Appearances", StringComparison.CurrentCultureIgnoreCase) Then
            Return "10"
        ElseIf String.Equals(leaveType, "Special Leave: Exam", StringComparison.CurrentCultureIgnoreCase) Then
            Return "11"
        ElseIf String.Equals(leaveType, "Special Leave: Sport/Culture", StringComparison.CurrentCultureIgnoreCase) Then
            Return "12"
        ElseIf String.Equals(leaveType, "Special Leave: Union matters", StringComparison.CurrentCultureIgnoreCase) Then
            Return "13"
        ElseIf String.Equals(leaveType, "Study Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Study") Then
            Return "14"
        ElseIf String.Equals(leaveType, "Unpaid Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Unpaid") Then
            Return "15"
        ElseIf String.Equals(leaveType, "Capped Leave", StringComparison.CurrentCultureIgnoreCase) Or leaveType.Contains("Capped") Then
            Return "16"
        Else
            Return "99"
        End If
    End Function

    ''' <summary>
    ''' Writes the other biographical and ICT fields for a personnel row, ending with the four
    ''' computer-usage reason elements.
    ''' </summary>
    Private Sub CreatePersonnelOtherBioInfo(ByVal rowIndex As Integer, ByVal personnelType As String)
        Dim columnValue As Object

        columnValue = GetItemValue(rowIndex, "PrevSName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelPreviousSurname", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "SACitizen")
        ' When SACitizen is "0", the IDNumber column is written as the passport number; in all
        ' other cases the passport number is blank.
        If (columnValue = "0") Then
            columnValue = GetItemValue(rowIndex, "IDNumber")
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelPassportNumber", Nothing, Nothing, columnValue)
        Else
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelPassportNumber", Nothing, Nothing, "")
        End If
        columnValue = GetItemValue(rowIndex, "WorkPermit")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "WorkPermitIndicator", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "WorkPermitNo")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "WorkPermitNumber", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "WorkPermitDate")
        ' The work permit date goes through GetValidDate before it is written.
        columnValue = GetValidDate(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "WorkPermitExpiryDate", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "Country")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CountryOfCitizenship", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "ICTSkill")
        columnValue = GetICTSkillLevel(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelICTSkill", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "ICTUsage")
        columnValue = GetComputerUsage(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelComputerUsage", Nothing, Nothing, columnValue)
        ' The CompUsage code string is split into four separate reason elements.
        CreateReasonForComputerUsageNodes(GetItemValue(rowIndex, "CompUsage"))
    End Sub


    ''' <summary>
    ''' Accepts only the full labels, for example "3=Adaptation" gives "3"; any other value,
    ''' including the digit alone, gives an empty string.
    ''' </summary>
    Private Function GetICTSkillLevel(ByVal columnValue As Object) As Object
        Select Case columnValue
            Case "0=No ICT skills"
                Return "0"
            Case "1=Entry Level"
                Return "1"
            Case "2=Adoption"
                Return "2"
            Case "3=Adaptation"
                Return "3"
            Case "4=Appropriation"
                Return "4"
            Case "5=Innovation"
                Return "5"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Maps usage frequency from "Daily" through "Never" to "1" through "5"; unmatched values give
    ''' an empty string.
    ''' </summary>
    Private Function GetComputerUsage(ByVal columnValue As Object) As Object
        Select Case columnValue
            Case "Daily"
                Return "1"
            Case "Weekly"
                Return "2"
            Case "Monthly"
                Return "3"
            Case "Rarely"
                Return "4"
            Case "Never"
                Return "5"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Matches the outcome text while ignoring case; any other value, including Nothing, returns
    ''' "6".
    ''' </summary>
    Private Function GetDisciplineOption(ByVal disciplineOption As String) As Object
        If String.Equals(disciplineOption, "Disciplined Internally", StringComparison.CurrentCultureIgnoreCase) Then
            Return "1"
        ElseIf String.Equals(disciplineOption, "Referred to Agency", StringComparison.CurrentCultureIgnoreCase) Then
            Return "2"
        ElseIf String.Equals(disciplineOption, "Suspended", StringComparison.CurrentCultureIgnoreCase) Then
            Return "3"
        ElseIf String.Equals(disciplineOption, "Recommended for Expulsion", StringComparison.CurrentCultureIgnoreCase) Then
            Return "4"
        ElseIf String.Equals(disciplineOption, "Expelled from this school", StringComparison.CurrentCultureIgnoreCase) Then
            Return "5"
        Else
            Return "6"
        End If
    End Function

    ''' <summary>
    ''' Remaps some barrier codes: "16" becomes "23", "17" becomes "26", "18" becomes "24", "19"
    ''' becomes "25" and "0" becomes "22". Every other code, for example "5", is returned unchanged.
    ''' </summary>
    Private Function GetLearnerBarrier(ByVal barrierID As String) As Object
        Select Case barrierID
            Case "16"
                Return "23"
            Case "17"
                Return "26"
            Case "18"
                Return "24"
            Case "19"
                Return "25"
            Case "0"
                Return "22"
        End Select
        Return barrierID
    End Function

    ''' <summary>
    ''' Writes the same value into all four secondary-barrier elements.
    ''' </summary>
    Private Sub DefaultLearnerBarriers(ByVal columnValue As Object)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning1ID", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning2ID", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning3ID", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning4ID", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Reads the first four characters as one-digit IDs; for example "1020" gives admin 1, teaching
    ''' 0, curriculum 2 and other 0. Characters after the fourth are ignored.
    ''' </summary>
    Private Sub CreateReasonForComputerUsageNodes(ByVal reasonForUsage As String)
        If Not String.IsNullOrWhiteSpace(reasonForUsage) AndAlso reasonForUsage.Length >= 4 Then
            Dim columnValue As String = reasonForUsage.Substring(0, 1)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SchoolAdminUsageReasonID", Nothing, Nothing, columnValue)
            columnValue = reasonForUsage.Substring(1, 1)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingUsageReasonID", Nothing, Nothing, columnValue)
            columnValue = reasonForUsage.Substring(2, 1)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CurriculumAdminUsageID", Nothing, Nothing, columnValue)
            columnValue = reasonForUsage.Substring(3, 1)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherUsageID", Nothing, Nothing, columnValue)
        Else
            ' Blank strings or strings shorter than four characters fall back to "0" for all four
            ' elements, so the same four elements are always written.
            DefaultComputerUsage()
        End If
    End Sub

    Private Sub DefaultComputerUsage()
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SchoolAdminUsageReasonID", Nothing, Nothing, "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingUsageReasonID", Nothing, Nothing, "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CurriculumAdminUsageID", Nothing, Nothing, "0")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherUsageID", Nothing, Nothing, "0")
    End Sub

    ''' <summary>
    ''' Validates the learner number and adds to the caller's errorCount through ByRef, writing each
    ''' rejection plus a blank line to rejectedListOfLearnersStream.
    ''' </summary>
    Private Sub CheckLuritsNumberLength(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String, ByVal transactionCategoryId As String)
        Try
            Dim columnValue As Object = GetItemValue(rowIndex, "LuritsNumber")
            Dim surname As Object = GetItemValue(rowIndex, "SName")
            Dim idNo As Object = GetItemValue(rowIndex, "IDNo")
            Dim accessionNo As Object = GetItemValue(rowIndex, "AccessionNo")
            ' Transaction category "4" requires the learner number to be blank once trimmed.
            If transactionCategoryId = "4" Then
                If (columnValue.ToString().Trim.Length > 0) Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid learner number. Learner number should be blank value.", surname & " " & learnerName, accessionNo))
                    rejectedListOfLearnersStream.WriteLine()
                End If
            Else
                ' Every other category requires exactly nine characters after trimming. Only the
                ' length is checked, so "12345678" (8) is rejected but any nine characters pass.
                If (columnValue.ToString().Trim.Length <> 9) Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid learner number. Learner number should be 9 digits long.", surname & " " & learnerName, accessionNo))
                    rejectedListOfLearnersStream.WriteLine()
                End If
            End If
        Catch ex As Exception
            Dim tmp = ex
        End Try
    End Sub
End Class

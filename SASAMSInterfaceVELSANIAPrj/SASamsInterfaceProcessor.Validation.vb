' Checks and cleans individual rows of an SA-SAMS export held in the shared dataset ds, where each
' routine addresses a row of its first table by index. The learner and personnel checks read
' columns through GetItemValue. For each failure they add to the caller's errorCount, passed by
' reference, and write a rejection line plus a blank separator line to
' rejectedListOfLearnersStream or rejectedListOfPersonnelStream. The correct...Row routines trim
' and normalise date and ID columns in place and report problems only as warnings on writestream.
' correctPersonnelRow combines both: it runs the personnel checks, then cleans the row, and
' returns whether any rejection was counted. The dataset must be loaded and all three writers open
' before any routine here runs, because none of them checks for that.
Imports System.IO
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.ServiceModel

Partial Public Class SASamsInterfaceProcessor

#Region "Validation"
    '**********************************************************
    ' VALIDATION ROUTINES
    '**********************************************************

    ''' <summary>
    ''' Validates that the ID number does not exceed the configured length (13 by default)
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <param name="errorCount"></param>
    ''' <remarks></remarks>
    Private Sub CheckIDNumberValueLength(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String)
        Dim idNumber As String = String.Empty
        Dim idnumberLength As Integer = 0
        ' The surname and accession number are read only to build the rejection message, in which
        ' the surname comes before the learner name passed in.
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNo = GetItemValue(rowIndex, "IDNo")
        Dim accessionNo = GetItemValue(rowIndex, "AccessionNo")
        idNumber = GetItemValue(rowIndex, "IDNo")
        Dim citizenship = GetItemValue(rowIndex, "Citizenship")

        ' A blank ID number, or a Citizenship of Immigrant in any letter case, ends the check at
        ' once without counting an error.
        If String.IsNullOrWhiteSpace(idNumber) Or String.Equals(citizenship.ToString, "Immigrant", StringComparison.CurrentCultureIgnoreCase) Then
            Return
        End If

        'Strip out spaces corretly and trim
        idNumber = idNumber.Replace(" ", "")
        idNumber = idNumber.Trim()

        ' The limit comes from the IDNumberLength app setting, and the else branch uses 13 when
        ' that setting is absent or not an integer. Only numbers longer than the limit are
        ' rejected, so a shorter number passes this check.
        If Int32.TryParse(ConfigurationManager.AppSettings.Get("IDNumberLength"), idnumberLength) Then
            If idNumber.Length > idnumberLength Then
                errorCount += 1

                ' A failing number counts one error, and the Return that follows skips the rest of
                ' the routine.
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid National ID Number length. number. Readjust to a valid ID Number length (13 digits).", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
                Return 'Break out
            End If
        Else
            'Invalid ID NUmber Length. Set it to 13 as default
            idnumberLength = 13

            If idNumber.Length > idnumberLength Then
                errorCount += 1

                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid National ID Number length. number. Readjust to a valid ID Number length (13 digits).", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
                Return 'Break out
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates whether the reason for no ID is provided. If no ID is provided them return if successful else break out with error message
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <param name="errorCount"></param>
    ''' <remarks></remarks>
    Private Sub CheckReasonforNoIDNumber(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String)
        Dim idnumberLength As Integer = 0
        Dim learnerNoIDReason As String = String.Empty
        learnerNoIDReason = GetItemValue(rowIndex, "ReasonForNoIDNo")
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNo = GetItemValue(rowIndex, "IDNo")
        Dim accessionNo = GetItemValue(rowIndex, "AccessionNo")

        ' An empty or whitespace reason means there is nothing to validate, so the routine returns
        ' without counting an error.
        If String.IsNullOrWhiteSpace(learnerNoIDReason) Then
            Return 'Break out because learner has a ID number.
        End If

        'Strip out spaces corretly and trim
        learnerNoIDReason = learnerNoIDReason.Replace(" ", "")
        learnerNoIDReason = learnerNoIDReason.Trim()

        ' Both branches accept exactly the strings 0, 1, 2, 3 and 4, so the outcome is the same
        ' whether or not the ReasonForNoIDNo setting parses.
        If Int32.TryParse(ConfigurationManager.AppSettings.Get("ReasonForNoIDNo"), idnumberLength) Then
            If Not (learnerNoIDReason = "0" Or learnerNoIDReason = "1" Or learnerNoIDReason = "2" Or learnerNoIDReason = "3" Or learnerNoIDReason = "4") Then 'between 0 And 4

                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid reason for no National ID Number. Readjust to a valid value (Refer to SA-SAMS Screen 3.1.1).", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
                Return

            End If
        Else
            'Set value explicitly to 4
            idnumberLength = 4
            If Not (learnerNoIDReason = "0" Or learnerNoIDReason = "1" Or learnerNoIDReason = "2" Or learnerNoIDReason = "3" Or learnerNoIDReason = "4") Then 'between 0 And 4
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid reason for no National ID Number. Readjust to a valid value (Refer to SA-SAMS Screen 3.1.1).", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
                Return
            End If
        End If
    End Sub
    ''' <summary>
    ''' Check the date registered at school for learner if its empty or not valid. Log warning if empty or fail. If valid format return
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <param name="errorCount"></param>
    ''' <remarks></remarks>
    Private Sub CheckDateRegisteredAtSchool(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String)
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNo = GetItemValue(rowIndex, "IDNo")
        Dim accessionNo = GetItemValue(rowIndex, "AccessionNo")
        Dim registeredAtSchoolDate = GetItemValue(rowIndex, "TheDate")
        ' A blank value and a value that DateTime.TryParse cannot read produce the same message
        ' and one added error.
        If Not String.IsNullOrWhiteSpace(registeredAtSchoolDate) Then
            Dim runtimeDate As DateTime = DateTime.MinValue
            ' TryParse uses the current culture, so which text forms are accepted depends on the
            ' regional settings of the machine. Only whether the parse succeeds matters here.
            If Not DateTime.TryParse(registeredAtSchoolDate, runtimeDate) Then
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid value for DateRegisteredAtSchool. Readjust to valid date (Refer to SA-SAMS Screen 3.1.1).", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
            End If
        Else
            errorCount += 1
            rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid value for DateRegisteredAtSchool. Readjust to valid date (Refer to SA-SAMS Screen 3.1.1).", surname & " " & learnerName, accessionNo))
            rejectedListOfLearnersStream.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Check learner grade is valid and not valued 0 or empty. In this case returns empty if he it learner grade zero or empty.
    ''' In that case skip all other tests and not log any database errors beacsue data is not correct
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <param name="errorCount"></param>
    ''' <remarks></remarks>
    Private Sub CheckLearnerGrade(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String)
        ' The raw Grade column goes through GetLearnerGrade first, and a blank or whitespace
        ' result is what counts as a missing grade.
        Dim learnerGrade As String = GetLearnerGrade(GetItemValue(rowIndex, "Grade"))
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNo = GetItemValue(rowIndex, "IDNo")
        Dim accessionNo = GetItemValue(rowIndex, "AccessionNo")
        If String.IsNullOrWhiteSpace(learnerGrade) Then
            errorCount += 1
            rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid Grade value. Please assign learner a Grade.", surname & " " & learnerName, accessionNo))
            rejectedListOfLearnersStream.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Check learner class is valid and not valued 0 or empty. In this case returns if valie exists.
    ''' In that case skip all other tests and not log any database errors beacsue data is not correct
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <param name="errorCount"></param>
    ''' <remarks></remarks>
    Private Sub CheckClassFundingType(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String)

        Dim learnerClassType As String = GetItemValue(rowIndex, "Type")
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNo = GetItemValue(rowIndex, "IDNo")
        Dim accessionNo = GetItemValue(rowIndex, "AccessionNo")
        Dim classTypeValue As Integer = 0
        Try

            ' Only whole numbers from 1 to 4 are accepted. For example, '3' passes, '0' and '5'
            ' fail the range test, 'A' fails the parse and a blank value fails the else branch.
            ' All of these failures write the same message.
            If Not String.IsNullOrWhiteSpace(learnerClassType) Then

                If Not Int32.TryParse(learnerClassType, classTypeValue) Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid class type value. Readjust to a valid class type .", surname & " " & learnerName, accessionNo))
                    rejectedListOfLearnersStream.WriteLine()
                    Return
                End If
                If classTypeValue < 1 Or classTypeValue > 4 Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid class type value. Readjust to a valid class type .", surname & " " & learnerName, accessionNo))
                    rejectedListOfLearnersStream.WriteLine()
                    Return
                End If
            Else
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid class type value. Readjust to a valid class type .", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
            End If

        Catch ex As Exception
            ' Any exception raised inside the Try block is also counted and reported as an invalid
            ' class type instead of reaching the caller.
            errorCount += 1
            rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid class type value. Readjust to a valid class type .", surname & " " & learnerName, accessionNo))
            rejectedListOfLearnersStream.WriteLine()
        End Try
    End Sub

    ''' <summary>
    ''' Check learner class name is not blank.
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <param name="errorCount"></param>
    ''' <remarks></remarks>
    Private Sub CheckClassName(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal learnerName As String)

        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNo = GetItemValue(rowIndex, "IDNo")
        Dim accessionNo = GetItemValue(rowIndex, "AccessionNo")
        Dim classname As String = GetItemValue(rowIndex, "ClassName")

        ' Only a blank or whitespace class name is rejected. An exception in this block is caught
        ' and ignored, so it counts no error.
        Try

            If String.IsNullOrWhiteSpace(classname) Then
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid class name. Learner class name cannot be blank.", surname & " " & learnerName, accessionNo))
                rejectedListOfLearnersStream.WriteLine()
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Personnel"
    ' <summary>
    ' Corrects the data for surrounding spaces and date errors
    ' for a current row in a personnel dataset
    ' </summary>
    ' <param name="rowIndex">The index of the current row to be processed</param>
    ' <remarks></remarks>
    Private Function correctPersonnelRow(ByVal rowIndex As Integer, ByVal personnelType As String, ByVal transactionCategoryId As String) As Boolean
        Dim obj As Object
        Dim str, name, idnum As String
        Dim fname As Object
        Dim isValid As Boolean = False
        Dim errorCount As Integer = 0

        ' name starts as the first name alone, and an FName that is Nothing or DBNull gives an
        ' empty string.
        fname = ds.Tables(0).Rows(rowIndex).Item("FName")
        If fname Is Nothing Or fname Is DBNull.Value Then
            name = ""
        Else
            name = fname
        End If

        'Check for no or incorrect 'gender id' value
        CheckStaffGenderId(rowIndex, errorCount, name, personnelType)

        'Check for no or incorrect 'population group' value
        CheckPersonnelPopulationGroupId(rowIndex, errorCount, name, personnelType)

        'Check for empty or incorrect 'date joined' value
        CheckPersonnelDateJoinedAtSchool(rowIndex, errorCount, name, personnelType)

        obj = ds.Tables(0).Rows(rowIndex).Item("SName")
        Dim ln As String = GetItemValue(rowIndex, "LuritsNumber")
        ' Transaction category 13 skips the Lurits number check. Every other category value,
        ' including an empty one, goes through it.
        If Not transactionCategoryId = "13" Then
            'Check for empty lurits number value
            CheckPersonnelLuritsNumber(rowIndex, errorCount, name, personnelType)
        End If
        ' The surname is added only here, after the check calls. CheckPersonnelDateJoinedAtSchool
        ' and CheckPersonnelLuritsNumber put SName in front of the name they receive, so passing
        ' them the full name would print the surname twice. With FName 'A' and SName 'B', name
        ' becomes 'A B'. With no FName it becomes ' B', starting with a space.
        If obj Is Nothing Or obj Is DBNull.Value Then
            name = "" & name
        Else
            name = name & " " & obj
        End If

        obj = ds.Tables(0).Rows(rowIndex).Item("DateJoined")
        If obj Is Nothing Or obj Is DBNull.Value Then
            str = ""
        Else

            str = obj.ToString().Trim()

        End If

        ' The shape test needs exactly 10 characters with slashes only at indexes 4 and 7. Only
        ' the positions are checked, so even '9999/99/99' passes. Every branch writes the trimmed
        ' text, or an empty string, back to the row. A bad or blank date only writes a warning
        ' quoting the original value and never touches errorCount.
        If Not str.Equals("") Then
            If str.Length() = 10 Then
                If str.IndexOf("/", 0) = 4 And str.IndexOf("/", 5) = 7 And str.LastIndexOf("/") = 7 Then
                    ds.Tables(0).Rows(rowIndex).Item("DateJoined") = str
                Else
                    writestream.WriteLine("WARNING FOR SA-SAMS The staff member registration date '" & obj & "' is invalid: Readjust to a valid date (staff member name = " & name & ")")
                    ds.Tables(0).Rows(rowIndex).Item("DateJoined") = str
                End If
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The staff member registration date '" & obj & "' is invalid: Readjust to a valid date (staff member name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("DateJoined") = str
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The staff member registration date '" & obj & "' is blank: Readjust to a valid date (staff member name = " & name & ")")
            ds.Tables(0).Rows(rowIndex).Item("DateJoined") = ""
        End If

        obj = ds.Tables(0).Rows(rowIndex).Item("BirthDate")
        If obj Is Nothing Or obj Is DBNull.Value Then
            str = ""
        Else
            str = obj.ToString().Trim()
        End If

        If Not str.Equals("") Then
            ' Birth dates are checked by length only. Any eight non-blank characters are kept with
            ' no warning, and other lengths get a warning but are still stored trimmed.
            If str.Length() = 8 Then
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = str
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The  staff member birth date '" & obj & "' is invalid: Readjust to a valid date ( staff member name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = str
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The  staff member birth date '" & obj & "' is blank: Readjust to a valid date ( staff member name = " & name & ")")
            ds.Tables(0).Rows(rowIndex).Item("BirthDate") = ""
        End If

        Dim citizenShipValue = GetItemValue(rowIndex, "SACitizen")
        ' The ID number is cleaned and checked only when SACitizen is exactly the string '1'. For
        ' any other value the IDNumber column is left unchanged.
        If citizenShipValue = "1" Then
            obj = ds.Tables(0).Rows(rowIndex).Item("IDNumber")
            If obj Is Nothing Or obj Is DBNull.Value Then
                idnum = ""
            Else
                ' Spaces, hyphens, slashes, dots and underscores are removed, so '12-34 56.78'
                ' becomes '12345678'. The cleaned value is stored whether or not isValidNationalId
                ' accepts it, and the warning quotes the uncleaned value.
                idnum = obj.ToString().Trim().Replace(" ", "")
                idnum = idnum.Replace("-", "").Replace("/", "")
                idnum = idnum.Replace(".", "").Replace("_", "")
            End If

            If Not idnum.Equals("") Then
                If isValidNationalId(idnum) Then
                    ds.Tables(0).Rows(rowIndex).Item("IDNumber") = idnum
                Else
                    writestream.WriteLine("WARNING FOR SA-SAMS The national ID number '" & obj & "' is invalid: Readjust to a valid value for SA citizens ( staff member name = " & name & ")")
                    ds.Tables(0).Rows(rowIndex).Item("IDNumber") = idnum
                End If
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The national ID number  is blank: Readjust to a valid value ( staff member name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("IDNumber") = ""
            End If

        End If

        ' Only rejections counted by the check routines decide the result. The writestream
        ' warnings above never make the row invalid.
        If errorCount > 0 Then
            isValid = False
        Else
            isValid = True
        End If

        Return isValid
    End Function

    ''' <summary>
    ''' Rejects a personnel row whose DateJoined is blank or whitespace, counting one error. Unlike
    ''' correctPersonnelRow it does not test the date's shape, so a badly formed non-blank date
    ''' passes here and only draws a warning there.
    ''' </summary>
    Private Sub CheckPersonnelDateJoinedAtSchool(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal personnelName As String, ByVal personnelType As String)
        ' The type code 'E', in any letter case, becomes the label Educator. Any other code
        ' becomes Staff Member, and that label is what the message shows.
        personnelType = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educator", "Staff Member")
        Dim dateJoinedAtSchool As Object
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNumber = GetItemValue(rowIndex, "IDNumber")

        Try

            dateJoinedAtSchool = GetItemValue(rowIndex, "DateJoined")

            If String.IsNullOrWhiteSpace(dateJoinedAtSchool) Then
                errorCount += 1
                rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] date registered at school is blank: Readjust to a valid date registered at school.", surname & " " & personnelName, personnelType, idNumber))
                rejectedListOfPersonnelStream.WriteLine()
            End If

        Catch ex As Exception
            ' An exception while reading or testing the value is reported with the same blank-date
            ' message and counted as one error.
            errorCount += 1
            rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] date registered at school is blank: Readjust to a valid date registered at school.", surname & " " & personnelName, personnelType, idNumber))
            rejectedListOfPersonnelStream.WriteLine()

        End Try

    End Sub

    ''' <summary>
    ''' Rejects a personnel row whose LuritsNumber is blank, whitespace or exactly '0'. The
    ''' comparison is a literal string match, so '00' passes. Exceptions are caught and ignored, so
    ''' a failure inside the check counts no error and does not stop the caller.
    ''' </summary>
    Private Sub CheckPersonnelLuritsNumber(ByVal rowIndex As Integer, ByRef errorCount As Integer, ByVal personnelName As String, ByVal personnelType As String)
        ' Maps the type code to the label Educator or Staff Member in the same way as the date
        ' check.
        personnelType = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educator", "Staff Member")
        Dim personnelLuritsNumber As String
        Dim surname = GetItemValue(rowIndex, "SName")
        Dim idNumber = GetItemValue(rowIndex, "IDNumber")
        Try

            personnelLuritsNumber = GetItemValue(rowIndex, "LuritsNumber")

            If String.IsNullOrWhiteSpace(personnelLuritsNumber) Or personnelLuritsNumber = "0" Then
                errorCount += 1
                rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] Lurits number cannot be blank or have zero value for Personnel Maintenance Record (Tx14).", surname & " " & personnelName, personnelType, idNumber))
                rejectedListOfPersonnelStream.WriteLine()
            End If

        Catch ex As Exception

        End Try


    End Sub
#End Region

#Region "School Governance"
    ''' <summary>
    ''' Builds an 'FName SName' name for warnings, then cleans DateElected with the same
    ''' 10-character, slashes-at-4-and-7 shape test used for DateJoined. Every outcome writes the
    ''' trimmed text, or an empty string, back to the row. Problems only produce warnings on
    ''' writestream, and nothing is counted or returned.
    ''' </summary>
    Private Sub correctSGBMemberRow(ByVal rowIndex As Integer)
        Dim str As String
        Dim name As String
        Dim fname As Object
        Dim obj As Object
        fname = ds.Tables(0).Rows(rowIndex).Item("FName")
        If fname Is Nothing Or fname Is DBNull.Value Then
            name = ""
        Else
            name = fname
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("SName")
        If obj Is Nothing Or obj Is DBNull.Value Then
            name = "" & name
        Else
            name = name & " " & obj
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("DateElected")
        If obj Is Nothing Or obj Is DBNull.Value Then
            str = ""
        Else
            str = obj.ToString().Trim()
        End If
        If Not str.Equals("") Then
            If str.Length() = 10 And str.IndexOf("/", 0) = 4 And str.IndexOf("/", 5) = 7 And str.LastIndexOf("/") = 7 Then
                ds.Tables(0).Rows(rowIndex).Item("DateElected") = str
            Else
                ' The warning quotes the original cell value, but the row keeps the trimmed text.
                writestream.WriteLine("WARNING FOR SA-SAMS The SGB member registration date '" & obj & "' is invalid: Readjust to a valid date (SGB member name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("DateElected") = str
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The SGB member registration date '" & obj & "' is blank: Readjust to a valid date (SGB member name = " & name & ")")
            ds.Tables(0).Rows(rowIndex).Item("DateElected") = ""
        End If
    End Sub

    ''' <summary>
    ''' Builds the same 'FName SName' name as the other row routines, but writes nothing to the row
    ''' or to any stream.
    ''' </summary>
    Private Sub correctSchoolGovernanceMemberRow(ByVal rowIndex As Integer)
        Dim name As String
        Dim fname As Object
        Dim obj As Object
        fname = ds.Tables(0).Rows(rowIndex).Item("FName")
        If fname Is Nothing Or fname Is DBNull.Value Then
            name = ""
        Else
            name = fname
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("SName")
        If obj Is Nothing Or obj Is DBNull.Value Then
            name = "" & name
        Else
            name = name & " " & obj
        End If
    End Sub
#End Region

#Region "Educator"
    ' <summary>
    ' Corrects the data for surrounding spaces and date errors
    ' for a current row in an educator dataset
    ' </summary>
    ' <param name="rowIndex">The index of the current row to be processed</param>
    ' <remarks></remarks>
    Private Sub correctEducatorRow(ByVal rowIndex As Integer)
        Dim obj As Object
        Dim str, name, idnum As String
        Dim fname As Object
        ' Follows the same clean-up steps as correctPersonnelRow, with three differences: it
        ' returns nothing, counts no errors, and cleans IDNumber on every row whatever the
        ' citizenship.
        fname = ds.Tables(0).Rows(rowIndex).Item("FName")
        If fname Is Nothing Or fname Is DBNull.Value Then
            name = ""
        Else
            name = fname
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("SName")
        If obj Is Nothing Or obj Is DBNull.Value Then
            name = "" & name
        Else
            name = name & " " & obj
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("DateJoined")
        If obj Is Nothing Or obj Is DBNull.Value Then
            str = ""
        Else
            str = obj.ToString().Trim()
        End If
        If Not str.Equals("") Then
            ' The shape test matches the personnel one: ten characters, with the only slashes at
            ' indexes 4 and 7.
            If str.Length() = 10 And str.IndexOf("/", 0) = 4 And str.IndexOf("/", 5) = 7 And str.LastIndexOf("/") = 7 Then
                ds.Tables(0).Rows(rowIndex).Item("DateJoined") = str
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The educator registration date '" & obj & "' is invalid: Readjust to a valid date (educator name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("DateJoined") = str
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The educator registration date '" & obj & "' is blank: Readjust to a valid date (educator name = " & name & ")")
            ds.Tables(0).Rows(rowIndex).Item("DateJoined") = ""
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("BirthDate")
        If obj Is Nothing Or obj Is DBNull.Value Then
            str = ""
        Else
            str = obj.ToString().Trim()
        End If
        If Not str.Equals("") Then
            ' As for personnel, only the length of eight is tested, and the trimmed text is stored
            ' either way.
            If str.Length() = 8 Then
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = str
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The educator birth date '" & obj & "' is invalid: Readjust to a valid date (educator name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = str
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The educator birth date '" & obj & "' is blank: Readjust to a valid date (educator name = " & name & ")")
            ds.Tables(0).Rows(rowIndex).Item("BirthDate") = ""
        End If
        obj = ds.Tables(0).Rows(rowIndex).Item("IDNumber")
        If obj Is Nothing Or obj Is DBNull.Value Then
            idnum = ""
        Else
            ' Separators are removed as for personnel. A number that isValidNationalId rejects is
            ' still stored cleaned, with a warning that quotes the original value.
            idnum = obj.ToString().Trim().Replace(" ", "")
            idnum = idnum.Replace("-", "").Replace("/", "")
            idnum = idnum.Replace(".", "").Replace("_", "")
        End If
        If Not idnum.Equals("") Then
            If isValidNationalId(idnum) Then
                ds.Tables(0).Rows(rowIndex).Item("IDNumber") = idnum
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The national ID number '" & obj & "' is invalid: Readjust to a valid value for SA citizens (educator name = " & name & ")")
                ds.Tables(0).Rows(rowIndex).Item("IDNumber") = idnum
            End If
        Else
            ' A missing or empty ID number is stored as an empty string, never as DBNull.
            writestream.WriteLine("WARNING FOR SA-SAMS The national ID number  is blank: Readjust to a valid value (educator name = " & name & ")")
            ds.Tables(0).Rows(rowIndex).Item("IDNumber") = ""
        End If
    End Sub
#End Region

End Class

' Validates and normalises learner rows of the shared DataSet table ds.Tables(0) before upload,
' and holds field checks used for learner and personnel rows. correctLearnerRow runs a series of
' Check routines that share a ByRef error counter and write rejection lines. That counter alone
' decides its Boolean result. It then cleans the registration date, birth date, ID number and
' three address lines in place, writing ADJUSTED or WARNING lines to writestream without affecting
' the result. Personnel checks follow the same pattern but write to rejectedListOfPersonnelStream,
' so ds and all writers must be ready before any of these methods is called.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Returns True only when no Check routine raised errCount. rowIndex indexes ds.Tables(0).Rows,
    ''' and the row's TheDate, BirthDate, IDNo and Address columns are overwritten in place on the
    ''' full path.
    ''' </summary>
    Private Function correctLearnerRow(rowIndex As Integer, transactionCategoryId As String) As Boolean
        Dim correct As Boolean = False
        ' Passed ByRef to every Check call so failures accumulate across them; none of the
        ' normalisation steps further down ever change it.
        Dim errCount As Integer = 0

        Dim itemValue As Object
        Dim learnerName As String
        Dim dateString As String
        Dim citizenship As String
        Dim idBirthDate As String
        Dim addressLine As String
        Dim idNo As String
        Dim birthDateWithoutCentury As String
        ' learnerName starts as the first name only. The Check calls below receive it before the
        ' surname is appended, because they prefix SName themselves. Appending earlier would print
        ' the surname twice in rejection lines.
        itemValue = ds.Tables(0).Rows(rowIndex).Item("FName")
        ' Nothing and DBNull both become an empty first name, so later concatenations always work
        ' on a String.
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            learnerName = CType(itemValue, String)
        Else
            learnerName = ""
        End If
        ' Categories "9" and "11" run only the LURITS number length check and return early, so no
        ' date, ID or address cleaning happens for those rows.
        If (transactionCategoryId = "9" Or transactionCategoryId = "11") Then
            CheckLuritsNumberLength(rowIndex, errCount, learnerName, transactionCategoryId)
            If errCount > 0 Then
                correct = False
            Else
                correct = True
            End If
            Return correct
        End If
        ' Each check runs even when an earlier one has failed, so one row can add several
        ' rejection lines and raise errCount more than once.
        CheckLuritsNumberLength(rowIndex, errCount, learnerName, transactionCategoryId)
        CheckPopulationGroupId(rowIndex, errCount, learnerName)
        CheckGenderId(rowIndex, errCount, learnerName)
        CheckDeceasedParentId(rowIndex, errCount, learnerName)
        CheckPrePrimaryProgrammeId(rowIndex, errCount, learnerName)
        CheckIDNumberValueLength(rowIndex, errCount, learnerName)
        CheckReasonforNoIDNumber(rowIndex, errCount, learnerName)
        CheckDateRegisteredAtSchool(rowIndex, errCount, learnerName)
        CheckLearnerGrade(rowIndex, errCount, learnerName)
        CheckClassFundingType(rowIndex, errCount, learnerName)
        CheckClassName(rowIndex, errCount, learnerName)

        itemValue = ds.Tables(0).Rows(rowIndex).Item("SName")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            ' With first name "X" and surname "Y" this gives "X Y", the name shown in the
            ' writestream lines below.
            learnerName = learnerName & " " & itemValue
        Else
            ' Without a surname, learnerName stays as the first name alone.
            learnerName = "" & learnerName
        End If
        'CHECK THAT VALUES ARE IN EXPECTED FORMAT 

        '    CHECK DateRegisteredAtSchool    
        itemValue = ds.Tables(0).Rows(rowIndex).Item("TheDate")
        ' The trimmed text is what gets validated and written back.
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            dateString = itemValue.ToString.Trim
        Else
            dateString = ""
        End If
        If Not dateString.Equals("") Then
            ' A separator must sit at index 4 and at index 7. "2015-01-20" passes and is stored as
            ' "2015/01/20" with a log line. "2015/01/20" is written back unchanged without a log
            ' line. "20/01/2015" has its slashes at 2 and 5, fails, and is left as it was with no
            ' line written.
            If dateString.Length = 10 Then
                If (dateString.IndexOf("/", 0, StringComparison.Ordinal) = 4 Or dateString.IndexOf("-", 0, StringComparison.Ordinal) = 4) And
                (dateString.IndexOf("/", 5, StringComparison.Ordinal) = 7 Or dateString.IndexOf("-", 5, StringComparison.Ordinal) = 7) And
                (dateString.LastIndexOf("/", StringComparison.Ordinal) = 7 Or dateString.LastIndexOf("-", StringComparison.Ordinal) = 7) Then
                    ds.Tables(0).Rows(rowIndex)("TheDate") = dateString.Replace("-", "/")
                    ' Replace returned a new string, so dateString still holds the original and
                    ' hyphens are detected here.
                    If dateString.IndexOf("-", StringComparison.Ordinal) <> -1 Then
                        writestream.WriteLine("ADJUSTED FOR UPLOAD The learner registration date '" & itemValue & "' is invalid: Replace -s with /s (learner name = " & learnerName & ")")
                    End If
                End If
            Else
                ' Any trimmed length other than 10 clears the date. For example, "2015/1/20" has 9
                ' characters. The log shows the untrimmed original value.
                writestream.WriteLine("ADJUSTED FOR UPLOAD The learner registration date '" & itemValue & "' is invalid: Readjust to a valid date (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex)("TheDate") = ""
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The learner registration date  is blank: Readjust to a valid date (learner name = " & learnerName & ")")
            ' A blank or DBNull date is stored as an empty string.
            ds.Tables(0).Rows(rowIndex)("TheDate") = ""

        End If
        '          PROCESS DATE OF BIRTH
        '        set SA-SAMS year Date of Birth from 3rd digit to end to remove the century.
        itemValue = ds.Tables(0).Rows(rowIndex).Item("BirthDate")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            dateString = itemValue.ToString.Trim
        Else
            dateString = ""
        End If
        If Not dateString.Equals("") Then
            ' An 8-character value such as "20150120" yields "150120", which is later compared
            ' with the first six characters of an SA ID number.
            If dateString.Length = 8 Then
                ds.Tables(0).Rows(rowIndex)("BirthDate") = dateString
                birthDateWithoutCentury = dateString.Substring(2)
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The learner birth date '" & itemValue & "' is invalid: Readjust to a valid date (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex)("BirthDate") = dateString
                ' Keeping the whole string means a malformed value such as "2015/01/20" can never
                ' equal the six ID characters. A valid SA ID therefore also gets the mismatch
                ' warning.
                birthDateWithoutCentury = dateString
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The learner birth date  is blank: Readjust to a valid date (learner name = " & learnerName & ")")
            ds.Tables(0).Rows(rowIndex)("BirthDate") = ""
            ' With an empty comparison value, every valid SA ID on this row also triggers the
            ' mismatch warning below.
            birthDateWithoutCentury = ""
        End If
        '                 CHECK Citizenship
        itemValue = ds.Tables(0).Rows(rowIndex).Item("Citizenship")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            ' The citizenship only decides whether the ID is validated below.
            citizenship = itemValue.ToString.Trim
        Else
            citizenship = ""
        End If

        '                     PROCESS South African ID NO
        '           if the IDNo contains separators then remove them
        itemValue = ds.Tables(0).Rows(rowIndex).Item("IDNo")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            idNo = itemValue.ToString.Trim
            ' For example, "12 34-56" becomes "123456". The log line reports the trimmed original.
            If idNo.Contains(" ") Or idNo.Contains("-") Or idNo.Contains("/") Or idNo.Contains(".") Or idNo.Contains("_") Then
                idNo = idNo.Replace(" ", "")
                idNo = idNo.Replace("-", "")
                idNo = idNo.Replace("/", "")
                idNo = idNo.Replace(".", "")
                idNo = idNo.Replace("_", "")
                ' The stripped number reaches the row only in the valid SA branch below. For other
                ' citizenships, the IDNo column keeps its original text.
                writestream.WriteLine("ADJUSTED FOR UPLOAD Removed separators from national ID number '" & itemValue.ToString.Trim & "' where appropriate: Readjust without ' ', '-', '/', '.', '_' (learner name = " & learnerName & ")")
            End If
        Else
            idNo = ""
        End If
        '       set delimiter substring of sa ID no containing the birth date
        idBirthDate = ""
        If Not idNo.Equals("") Then
            ' The length guard keeps Substring from throwing on a one-character value. The
            ' comparison is case-sensitive, so "sa" skips ID validation entirely.
            If citizenship.Length > 1 AndAlso citizenship.Substring(0, 2) = "SA" Then
                If isValidNationalId(idNo) Then
                    ' A South African ID number begins with the holder's birth date as yymmdd, so
                    ' these six characters should equal birthDateWithoutCentury.
                    idBirthDate = idNo.Substring(0, 6)
                    ds.Tables(0).Rows(rowIndex)("IDNo") = idNo
                    If birthDateWithoutCentury <> idBirthDate Then
                        writestream.WriteLine("WARNING FOR SA-SAMS The SA national ID number '" & idNo & "' does not match the birth date '" & birthDateWithoutCentury & "' (without century): Readjust to valid ID and/or birth date values (learner name = " & learnerName & ")")
                    End If
                Else
                    ' An SA ID that fails isValidNationalId is cleared from the row. The log shows
                    ' the value as read, before trimming or stripping.
                    writestream.WriteLine("ADJUSTED FOR UPLOAD The SA national ID number '" & itemValue & "' is invalid: Readjust to a valid value (learner name = " & learnerName & ")")
                    ds.Tables(0).Rows(rowIndex)("IDNo") = ""
                End If
            End If
        End If

        '                 CHECK Address1
        itemValue = ds.Tables(0).Rows(rowIndex).Item("Address1")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            ' Trim removes surrounding whitespace first; then CR and LF are removed wherever they
            ' occur.
            addressLine = itemValue.ToString.Trim.Replace(vbCr, "").Replace(vbLf, "")
            ' CHECK FOR CarriageReturn LineFeed
            If itemValue.ToString.Length > addressLine.Length Then
                writestream.WriteLine("ADJUSTED FOR UPLOAD Carriage return and line feed characters removed from Address line 1 (learner name = " & learnerName & ")")
            End If
        Else
            addressLine = ""
        End If
        If Not addressLine.Equals("") Then
            ' Lines longer than 50 characters are cut. A 63-character street line keeps its first
            ' 50 characters, and the log shows the full original.
            If addressLine.Length <= 50 Then
                ds.Tables(0).Rows(rowIndex)("Address1") = addressLine
            Else
                writestream.WriteLine("ADJUSTED FOR UPLOAD The street number and name '" & itemValue & "' is invalid: Readjust to a valid street number and name (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex)("Address1") = addressLine.Substring(0, 50)
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The street number and name is blank: Readjust to a non-blank street number and name (learner name = " & learnerName & ")")
            ' Blank or DBNull lines are stored as empty strings and only warned about, never
            ' counted as errors.
            ds.Tables(0).Rows(rowIndex)("Address1") = ""
        End If

        '                 CHECK Address2
        itemValue = ds.Tables(0).Rows(rowIndex).Item("Address2")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            ' Same cleaning, 50-character limit and blank handling as Address1, applied to the
            ' suburb line.
            addressLine = itemValue.ToString.Trim.Replace(vbCr, "").Replace(vbLf, "")
            ' CHECK FOR CarriageReturn LineFeed
            If itemValue.ToString.Length > addressLine.Length Then
                writestream.WriteLine("ADJUSTED FOR UPLOAD Carriage return and line feed characters removed from Address line 2 (learner name = " & learnerName & ")")
            End If
        Else
            addressLine = ""
        End If
        If Not addressLine.Equals("") Then
            If addressLine.Length <= 50 Then
                ds.Tables(0).Rows(rowIndex)("Address2") = addressLine
            Else
                writestream.WriteLine("ADJUSTED FOR UPLOAD The suburb name '" & itemValue & "' is invalid: Readjust to a valid suburb name (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex)("Address2") = addressLine.Substring(0, 50)
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The suburb name is blank: Readjust to a non-blank suburb name (learner name = " & learnerName & ")")
            ds.Tables(0).Rows(rowIndex)("Address2") = ""
        End If


        '                 CHECK Address3
        itemValue = ds.Tables(0).Rows(rowIndex).Item("Address3")
        If Not (itemValue Is Nothing Or itemValue Is DBNull.Value) Then
            ' Same cleaning, 50-character limit and blank handling as Address1, applied to the
            ' town/city line.
            addressLine = itemValue.ToString.Trim.Replace(vbCr, "").Replace(vbLf, "")
            ' CHECK FOR CarriageReturn LineFeed
            If itemValue.ToString.Length > addressLine.Length Then
                writestream.WriteLine("ADJUSTED FOR UPLOAD Carriage return and line feed characters removed from Address line 3 (learner name = " & learnerName & ")")
            End If
        Else
            addressLine = ""
        End If

        If Not addressLine.Equals("") Then
            If addressLine.Length <= 50 Then
                ds.Tables(0).Rows(rowIndex)("Address3") = addressLine
            Else
                writestream.WriteLine("ADJUSTED FOR UPLOAD The town/city name '" & itemValue & "' is invalid: Readjust to a valid town/city name (learner name = " & learnerName & ")")
                ds.Tables(0).Rows(rowIndex)("Address3") = addressLine.Substring(0, 50)
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The town/city name is blank: Readjust to a non-blank town/city (learner name = " & learnerName & ")")
            ds.Tables(0).Rows(rowIndex)("Address3") = ""
        End If
        ' Only the Check routines feed this count, so a row with only ADJUSTED or WARNING lines
        ' still returns True.
        If errCount > 0 Then
            correct = False
        Else
            correct = True
        End If
        Return correct
    End Function


    'CHECK GenderId
    Private Sub CheckGenderId(rowIndex As Integer, ByRef errorCount As Integer, learnerName As String)
        ' Surname and accession number are read before the Try so the catch block can still print
        ' them.
        Dim genderId As Object
        Dim surname As Object = GetItemValue(rowIndex, "SName")
        Dim idNo As Object = GetItemValue(rowIndex, "IDNo")
        Dim learnerAccessionNo As Object = GetItemValue(rowIndex, "AccessionNo")
        Try
            genderId = ds.Tables(0).Rows(rowIndex).Item("Gender")
            ' The raw Gender value is passed through GetGenderId; a null or whitespace result
            ' counts as one error.
            genderId = GetGenderId(genderId)

            If String.IsNullOrWhiteSpace(CStr(genderId)) Then
                errorCount += 1
                ' The name prints surname first. For surname "Y" and first name "X" it reads "Y
                ' X", and a blank line follows each rejection as a separator.
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] gender is blank.  Readjust to a valid gender.",
                                                        String.Concat(surname, " ", learnerName), learnerAccessionNo))
                rejectedListOfLearnersStream.WriteLine()
            End If
        Catch ex As Exception
            ' Any exception while reading or mapping, such as a missing Gender column, counts as
            ' one error and writes the same message as a blank result.
            errorCount += 1
            rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] gender is blank.  Readjust to a valid gender.",
                                                        String.Concat(surname, " ", learnerName), learnerAccessionNo))
            rejectedListOfLearnersStream.WriteLine()
        End Try

    End Sub

    'CHECK GenderId
    Private Sub CheckStaffGenderId(rowIndex As Integer, ByRef errorCount As Integer, personnelName As String, personnelType As String)
        ' "E" in any case becomes "Educator"; every other value, including an empty one, becomes
        ' "Staff Member". The reassignment is local to this call.
        personnelType = CStr(IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educator", "Staff Member"))
        Dim genderId As Object
        Dim surname As Object = GetItemValue(rowIndex, "SName")
        ' Personnel rows carry their identity number in IDNumber, whereas learner rows use IDNo.
        Dim idNo As Object = GetItemValue(rowIndex, "IDNumber")
        Try
            genderId = ds.Tables(0).Rows(rowIndex).Item("Gender")
            genderId = GetGenderId(genderId)
            ' A null or whitespace result from GetGenderId counts as one error.
            If String.IsNullOrWhiteSpace(CStr(genderId)) Then
                errorCount += 1
                rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] has invalid gender. Readjust to a valid gender.",
                                 String.Concat(surname, " ", personnelName), personnelType, idNo))
                rejectedListOfPersonnelStream.WriteLine()
            End If

        Catch ex As Exception
            ' Any exception during the read or mapping is treated the same as an invalid gender.
            errorCount += 1
            rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] has invalid gender. Readjust to a valid gender.",
                                                String.Concat(surname, " ", personnelName), personnelType, idNo))
            rejectedListOfPersonnelStream.WriteLine()
        End Try

    End Sub


    'CHECK PopulationGroupId
    Private Sub CheckPersonnelPopulationGroupId(rowIndex As Integer, ByRef errorCount As Integer, personnelName As String, personnelType As String)
        ' Same "E" to "Educator" mapping as CheckStaffGenderId.
        personnelType = CStr(IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educator", "Staff Member"))
        Dim populationGroupId As Object
        Dim surname As Object = GetItemValue(rowIndex, "SName")
        Dim idNo As Object = GetItemValue(rowIndex, "IDNumber")
        Try
            populationGroupId = ds.Tables(0).Rows(rowIndex).Item("Race")
            ' The Race column is mapped through GetPopulationGroupID; an empty mapping means the
            ' group is rejected.
            populationGroupId = GetPopulationGroupID(populationGroupId)
            If String.IsNullOrWhiteSpace(CStr(populationGroupId)) Then
                errorCount += 1
                rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] population group is blank: Readjust to a valid population group .",
                                        String.Concat(surname, " ", personnelName), personnelType, idNo))
                rejectedListOfPersonnelStream.WriteLine()
            End If


        Catch ex As Exception
            ' Exceptions during the read or mapping count as one error with the same message.
            errorCount += 1
            rejectedListOfPersonnelStream.WriteLine(String.Format("PERSONNEL [Name: {0} - Personnel Type: {1} - ID/PassportNo: {2}] population group is blank: Readjust to a valid population group .",
                                    String.Concat(surname, " ", personnelName), personnelType, idNo))
            rejectedListOfPersonnelStream.WriteLine()
        End Try

    End Sub


    'CHECK PopulationGroupId
    Private Sub CheckPopulationGroupId(rowIndex As Integer, ByRef errorCount As Integer, learnerName As String)
        Dim populationGroupId As Object
        Dim surname As Object = GetItemValue(rowIndex, "SName")
        Dim idNo As Object = GetItemValue(rowIndex, "IDNo")
        Dim learnerAccessionNo As Object = GetItemValue(rowIndex, "AccessionNo")
        Try
            populationGroupId = ds.Tables(0).Rows(rowIndex).Item("Race")
            ' Same Race mapping as the personnel check, but failures go to the learner rejection
            ' list with the accession number.
            populationGroupId = GetPopulationGroupID(populationGroupId)
            If String.IsNullOrWhiteSpace(CStr(populationGroupId)) Then
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] population group cannot be blank. Readjust to a valid population group.",
                                                                      String.Concat(surname, " ", learnerName), learnerAccessionNo))
                rejectedListOfLearnersStream.WriteLine()
            End If
        Catch ex As Exception
            ' Any exception counts as one error and writes the blank-group message.
            errorCount += 1
            rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] population group cannot be blank. Readjust to a valid population group.",
                                                                 String.Concat(surname, " ", learnerName), learnerAccessionNo))
            rejectedListOfLearnersStream.WriteLine()
        End Try

    End Sub

    '   CHECK DeceasedParentId
    Private Sub CheckDeceasedParentId(rowIndex As Integer, ByRef errorCount As Integer, learnerName As String)
        Dim deceasedParentValue As Object
        Dim surname As Object = GetItemValue(rowIndex, "SName")
        Dim idNo As Object = GetItemValue(rowIndex, "IDNo")
        Dim learnerAccessionNo As Object = GetItemValue(rowIndex, "AccessionNo")
        Try
            deceasedParentValue = GetItemValue(rowIndex, "DeceasedParent")
            ' A blank value is rejected, so "no deceased parent" must be supplied explicitly as 0.
            If Not String.IsNullOrWhiteSpace(CStr(deceasedParentValue)) Then
                Dim value As String = CStr(deceasedParentValue)
                Dim outInt As Integer = 0
                ' Only Integer.TryParse is applied here. "2" passes, while "Mother" or "1.5" fail.
                If Not (Integer.TryParse(value, outInt)) Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid Deceased Parent value. Readjust to a valid value (0 = None, 1 = Mother, 2 = Father, 3 = Both).",
                                                String.Concat(surname, " ", learnerName), learnerAccessionNo))
                    rejectedListOfLearnersStream.WriteLine()
                End If
            Else
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid Deceased Parent value. Readjust to a valid value (0 = None, 1 = Mother, 2 = Father, 3 = Both).",
                                                            String.Concat(surname, " ", learnerName), learnerAccessionNo))
                rejectedListOfLearnersStream.WriteLine()

            End If

        Catch ex As Exception
            ' Any exception in this check counts as exactly one error before the message is
            ' written.
            errorCount += 1
            Try
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid Deceased Parent value. Readjust to a valid value (0 = None, 1 = Mother, 2 = Father, 3 = Both).",
                                                  String.Concat(surname, " ", learnerName), learnerAccessionNo))
                rejectedListOfLearnersStream.WriteLine()
            Catch
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] has invalid Deceased Parent value. Readjust to a valid value (0 = None, 1 = Mother, 2 = Father, 3 = Both).",
                                                        String.Concat(surname, " ", learnerName), learnerAccessionNo))
                rejectedListOfLearnersStream.WriteLine()
            End Try


        End Try

    End Sub


    '   CHECK PrePrimaryProgrammeId
    Private Sub CheckPrePrimaryProgrammeId(rowIndex As Integer, ByRef errorCount As Integer, learnerName As String)
        ' Unlike the gender and population checks, an exception here is swallowed without adding
        ' to errorCount.
        Dim prePrimaryProgrammeId As Object
        Dim typeOfPlacementOfSchool As Integer = 0
        Dim surname As Object = GetItemValue(rowIndex, "SName")
        Dim idNo As Object = GetItemValue(rowIndex, "IDNo")
        Dim learnerAccessionNo As Object = GetItemValue(rowIndex, "AccessionNo")
        Try
            prePrimaryProgrammeId = GetItemValue(rowIndex, "PreviousPlacementofSchool")
            If Not (String.IsNullOrWhiteSpace(CStr(prePrimaryProgrammeId))) Then
                ' Only the values "1" through "5" pass; for example, "0" or "6" adds one error.
                If Not (prePrimaryProgrammeId = "1" Or prePrimaryProgrammeId = "2" Or
                        prePrimaryProgrammeId = "3" Or prePrimaryProgrammeId = "4" Or
                        prePrimaryProgrammeId = "5") Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] previous enrollment value is invalid. Readjust to a valid value (Refer to SA-SAMS Screen 3.1.1).",
                                             String.Concat(surname, " ", learnerName), learnerAccessionNo))
                    rejectedListOfLearnersStream.WriteLine()
                End If
            Else
                ' A blank previous-placement value counts as an error, with the same message as an
                ' out-of-range one.
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine(String.Format("LEARNER [Name: {0} - AccessionNo: {1}] previous enrollment value is invalid. Readjust to a valid value (Refer to SA-SAMS Screen 3.1.1).",
                                           String.Concat(surname, " ", learnerName), learnerAccessionNo))
                rejectedListOfLearnersStream.WriteLine()

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Transport must be a whole number from 1 to 10. These lines use the LURITS EXTRACT wording,
    ''' print learnerName alone, and add no blank separator line. The first read is outside any Try,
    ''' so its exceptions reach the caller.
    ''' </summary>
    Private Sub CheckModelOfTransport(rowIndex As Integer, ByRef errorCount As Integer, learnerName As String)
        Dim transportString As Object
        Dim transport As Integer = 0
        transportString = GetItemValue(rowIndex, "Transport")
        If Not (String.IsNullOrWhiteSpace(CStr(transportString))) Then
            ' "abc" fails the parse, "11" parses but exceeds 10, and "5" passes; each failure adds
            ' one error.
            If Not (Integer.TryParse(CStr(transportString), transport)) Then
                errorCount += 1
                rejectedListOfLearnersStream.WriteLine("LURITS EXTRACT WARNING FOR SA-SAMS: The learner Transport value '" & transportString & "'  is invalid: Readjust to a valid Transport (values 1-10) (learner name = " & learnerName & ")")
            Else
                If transport < 1 Or transport > 10 Then
                    errorCount += 1
                    rejectedListOfLearnersStream.WriteLine("LURITS EXTRACT WARNING FOR SA-SAMS: The learner Transport value '" & transportString & "' is invalid: Readjust to a valid Transport (values 1-10) (learner name = " & learnerName & ")")
                End If
            End If
        Else
            ' A blank value adds one error. The value is read again for the message, and if that
            ' read throws, a message without the value is written instead.
            errorCount += 1
            Try
                transportString = GetItemValue(rowIndex, "Transport")
                rejectedListOfLearnersStream.WriteLine("LURITS EXTRACT WARNING FOR SA-SAMS: The learner Transport value '" & transportString & "' is invalid: Readjust to a valid Transport (values 1-10) (learner name = " & learnerName & ")")
            Catch
                rejectedListOfLearnersStream.WriteLine("LURITS EXTRACT WARNING FOR SA-SAMS: The learner Transport value is invalid: Readjust to a valid Transport (values 1-10) (learner name = " & learnerName & ")")
            End Try

        End If

    End Sub

End Class

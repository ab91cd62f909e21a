' Turns fields from rows of ds.Tables(0) into child elements under topLayoutNode1 through
' xmlp.addChildOfChild, mostly replacing free text with numeric code strings and empty text for
' unmatched values. The methods share the class fields ds, sql, xmlp, topLayoutNode1 and
' nextLayoutNode1 and do not return the elements they build. Each add appends an element, so the
' order of calls inside a method is the order of elements in the output. The governance builders
' call the contact, address and police-station helpers partway through, so those helpers' elements
' are placed between their own.
Imports SASAMSInterfaceHelpers

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Runs its own query and then reads only the first row of ds.Tables(0) after getRows. The
    ''' Category filter is "Educators" when personnelType is "E" in any case, and "Staff" for any
    ''' other value. If the query returns no rows, neither ReasonLeftID nor CauseOfDeathID is
    ''' written.
    ''' </summary>
    Private Sub CreatePersonnelReasonLeftAndCauseOfDeath(ByVal rowID As String, ByVal transactionCategoryId As String, ByVal personnelType As String)
        Dim reasonLeftColValue As Object
        Dim colvalue As Object
        ' Reset to 0 again after the query, so only the first matching row is ever used even when
        ' several rows match.
        Dim rowIndex As Object = 0

        sql = "select * from Mortality where Linkid = " & rowID & "and Category ='" & IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educators", "Staff") & "'"
        getRows(sql)
        rowIndex = 0

        If rowIndex < ds.Tables(0).Rows.Count Then
            reasonLeftColValue = ds.Tables(0).Rows(rowIndex)("Incident")
            ' Or evaluates both sides, which is harmless here because neither side dereferences
            ' the value.
            If reasonLeftColValue Is Nothing Or reasonLeftColValue Is DBNull.Value Then
                reasonLeftColValue = ""
            End If
            ' Category "15" forces reason code 8 whatever Incident holds; no Incident text maps to
            ' 8, so this is the only way to produce it.
            If transactionCategoryId = "15" Then
                reasonLeftColValue = "8"
            Else
                ' Incident is trimmed and lowercased before matching, so " Death " gives "2". Any
                ' other text, including the empty string from a null, writes an empty
                ' ReasonLeftID.
                Select Case reasonLeftColValue.ToString.Trim().ToLower()
                    Case "absconded"
                        reasonLeftColValue = "1"
                    Case "death"
                        reasonLeftColValue = "2"
                    Case "dismissal"
                        reasonLeftColValue = "3"
                    Case "resignation"
                        reasonLeftColValue = "4"
                    Case "retirement"
                        reasonLeftColValue = "5"
                    Case "seconded"
                        reasonLeftColValue = "6"
                    Case "transferred"
                        reasonLeftColValue = "7"
                    Case "end of contract"
                        reasonLeftColValue = "9"
                    Case "promotion"
                        reasonLeftColValue = "10"
                    Case "substitute"
                        reasonLeftColValue = "11"
                    Case Else
                        reasonLeftColValue = ""
                End Select
            End If

            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "ReasonLeftID", Nothing, Nothing, reasonLeftColValue)
            ' A cause of death is written only for category "16". For other categories the
            ' Mortality column is never read.
            If transactionCategoryId = "16" Then
                colvalue = ds.Tables(0).Rows(rowIndex)("Mortality")
                If colvalue Is Nothing Or colvalue Is DBNull.Value Then
                    colvalue = ""
                End If
                ' Mortality is lowercased but not trimmed, so "Accident" gives "2" but "accident "
                ' with a trailing space falls to the empty code.
                Select Case colvalue.ToString().ToLower()
                    Case "illness"
                        colvalue = "1"
                    Case "accident"
                        colvalue = "2"
                    Case "suicide"
                        colvalue = "3"
                    ' Both the long and the short spelling map to code 4.
                    Case "violence and homicide", "violence"
                        colvalue = "4"
                    Case "unknown"
                        colvalue = "5"
                    Case Else
                        colvalue = ""
                End Select
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                        "CauseOfDeathID", Nothing, Nothing, colvalue)
            End If
        End If

    End Sub


    ''' <summary>
    ''' The sequence of adds fixes the element order: identity, gender, population group, encrypted
    ''' ID, home language, then the contact and address elements, then membership type, dates,
    ''' capacity, status and education level. Police station details come last and are added only
    ''' for member type ID 8.
    ''' </summary>
    Private Sub CreateSGBMemberBIODetails(rowIndex As Integer)

        Dim colvalue As Object
        Dim memberType As String
        colvalue = GetItemValue(rowIndex, "Title")
        ' Title, race and language text go through the helper classes from SASAMSInterfaceHelpers,
        ' and the element holds whatever ID they return.
        colvalue = TitleHelper.GetTitleID(colvalue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "TitleID", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Initials")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "Initials", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "FName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "FirstName", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "SName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "Surname", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Gender")
        CreateGenderNode(colvalue)

        colvalue = GetItemValue(rowIndex, "Race")
        colvalue = RaceHelper.GetRaceID(colvalue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBPopulationGroupID", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "IDNumber")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "NationalIDNumber", Nothing, Nothing, colvalue)
        ' Called right after the NationalIDNumber element is appended, so the element already
        ' exists when encryptXML runs on that name.
        xmlp.encryptXML("NationalIDNumber", "lurits")

        colvalue = GetItemValue(rowIndex, "LangHome")

        colvalue = LanguageHelper.GetLanguageID(colvalue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "HomeLanguageID", Nothing, Nothing, colvalue)

        ' The contact and address helpers append to the same topLayoutNode1, which places their
        ' elements between HomeLanguageID and TypeOfMemberID.
        CreateSGBContactdetails(rowIndex)
        CreateSGBAddress(rowIndex)
        colvalue = GetItemValue(rowIndex, "TypeOfMember")
        colvalue = GetTypeOfMemberID(colvalue)
        ' memberType holds the mapped ID from GetTypeOfMemberID, not the raw TypeOfMember text, so the
        ' "8" test below compares IDs.
        memberType = colvalue
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "TypeOfMemberID", Nothing, Nothing, colvalue)

        ' GetSGBValidDate writes an empty element when the column is null and the compact date
        ' form otherwise.
        colvalue = GetSGBValidDate(rowIndex, "DateElected")

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "DateElected", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Capacity")
        colvalue = GetCapacityID(colvalue)

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBCapacityID", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Status")
        ' Only "A", in any case, gives status 1; every other value, including empty, gives 2. IIf
        ' returns an Integer here, not a String.
        colvalue = IIf(colvalue.ToString().Equals("A", StringComparison.InvariantCultureIgnoreCase), 1, 2)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBStatusID", Nothing, Nothing, colvalue)

        ' EdLevel is written as it stands, with no mapping to an ID.
        colvalue = GetItemValue(rowIndex, "EdLevel")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "LevelOfEducationID", Nothing, Nothing, colvalue)

        colvalue = GetSGBValidDate(rowIndex, "TermEnds")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBTermEnds", Nothing, Nothing, colvalue)

        colvalue = GetSGBValidDate(rowIndex, "DateResigned")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBDateResigned", Nothing, Nothing, colvalue)
        ' Relies on GetTypeOfMemberID returning something whose string form is "8"; the comparison
        ' is a string comparison against the mapped ID.
        If memberType = "8" Then
            CreatePoliceStationDetails(rowIndex)
        End If

    End Sub
    ''' <summary>
    ''' Builds the same identity and contact block as CreateSGBMemberBIODetails, but the population
    ''' group and contact elements use SGM names. It writes no dates, capacity, status or education
    ''' level. It ends with police station details for type 8 and then the membership nodes.
    ''' </summary>
    Private Sub CreateSchoolGovernanceBIODetails(rowIndex As Integer)
        Dim colvalue As Object
        Dim memberType As String

        colvalue = GetItemValue(rowIndex, "Title")
        colvalue = TitleHelper.GetTitleID(colvalue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "TitleID", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Initials")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "Initials", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "FName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "FirstName", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "SName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "Surname", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Gender")
        CreateGenderNode(colvalue)

        colvalue = GetItemValue(rowIndex, "Race")
        colvalue = RaceHelper.GetRaceID(colvalue.ToString())
        ' The element name is SGMPopulationGroupID here, unlike SGBPopulationGroupID in the SGB
        ' builder.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGMPopulationGroupID", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "IDNumber")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "NationalIDNumber", Nothing, Nothing, colvalue)
        xmlp.encryptXML("NationalIDNumber", "lurits")

        colvalue = GetItemValue(rowIndex, "LangHome")

        colvalue = LanguageHelper.GetLanguageID(colvalue.ToString())
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "HomeLanguageID", Nothing, Nothing, colvalue)

        CreateSchoolGovernancememberContactdetails(rowIndex)
        CreateSchoolGovernanceAddress(rowIndex)

        colvalue = GetItemValue(rowIndex, "TypeOfMember")
        colvalue = GetTypeOfMemberID(colvalue)
        memberType = colvalue
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "TypeOfMemberID", Nothing, Nothing, colvalue)



        ' Police station elements come before CreateMembershipsNodes, which also receives the
        ' mapped member type ID.
        If memberType = "8" Then
            CreatePoliceStationDetails(rowIndex)
        End If
        ' memberType is the mapped ID, not the raw TypeOfMember text.
        CreateMembershipsNodes(rowIndex, memberType)



    End Sub
    ''' <summary>
    ''' Returns the cell as four-digit year, two-digit month and two-digit day with no separators,
    ''' using the invariant culture. Null or DBNull gives String.Empty. Convert.ToDateTime throws
    ''' for text it cannot parse, and that exception is not caught here.
    ''' </summary>
    Function GetSGBValidDate(indexKey As Integer, columnKey As String) As String
        If Not ((ds.Tables(0).Rows(indexKey)(columnKey) Is Nothing _
           Or ds.Tables(0).Rows(indexKey)(columnKey) Is DBNull.Value)) Then
            Dim dateValue As DateTime? = Convert.ToDateTime(ds.Tables(0).Rows(indexKey)(columnKey))
            Return dateValue.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Splits at the first space only: "Mary Anne Jo" gives "Mary" and "Anne Jo".
    ''' A name with no inner space still writes an empty PersonnelSecondName
    ''' node. The value must not be Nothing, because ToString is called on it; DBNull turns into an
    ''' empty first name.
    ''' </summary>
    Private Sub CreatePersonnelFirstName(columnValue As Object)
        columnValue = columnValue.ToString().Trim()
        ' After Trim the string cannot start with a space, so any space sits at index 1 or later
        ' and "> 0" amounts to "contains a space".
        If columnValue.ToString().IndexOf(" ") > 0 Then
            Dim splitName As String = columnValue.ToString()
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                        "PersonnelFirstName", Nothing, Nothing, splitName.Substring(0, splitName.IndexOf(" ")))
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                        "PersonnelSecondName", Nothing, Nothing, splitName.Substring(splitName.IndexOf(" ") + 1))
        Else
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                 "PersonnelFirstName", Nothing, Nothing, columnValue)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                        "PersonnelSecondName", Nothing, Nothing, "")
        End If

    End Sub


    ''' <summary>
    ''' Maps the raw gender value with GetGenderId and always writes a GenderID element, empty when
    ''' the value is not recognised.
    ''' </summary>
    Private Sub CreateGenderNode(columnValue As Object)
        columnValue = GetGenderId(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                        "GenderID", Nothing, Nothing, columnValue)
    End Sub
    ''' <summary>
    ''' Only the exact strings "Male" and "Female" match, with no trimming, so " Male" gives the
    ''' empty ID. Returns Object, so the caller gets a String in all three branches.
    ''' </summary>
    Private Function GetGenderId(columnValue As Object) As Object
        Select Case columnValue
            Case Is = "Male"
                columnValue = "1"
            Case Is = "Female"
                columnValue = "2"
            Case Else
                columnValue = ""
        End Select
        Return columnValue
    End Function


    ''' <summary>
    ''' Builds landline and cellphone elements from three columns, stripping spaces and dashes
    ''' first. Every code and number passes through CheckPersonnelTelephoneCode or
    ''' CheckPersonnelTelephoneNumber with the personnel name and type, and the element holds
    ''' whatever those checks return. Email is written without cleaning.
    ''' </summary>
    Private Sub CreatePersonnelContactdetails(ByVal rowIndex As Integer, ByVal personnelType As String, ByVal personnelName As String)
        Dim colvalue As Object
        colvalue = ds.Tables(0).Rows(rowIndex)("Tel1Code")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
        End If
        colvalue = CheckPersonnelTelephoneCode(colvalue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "PersonnelTelephoneCode", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("Tel1")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
        End If
        colvalue = CheckPersonnelTelephoneNumber(colvalue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "PersonnelTelephone", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("Tel2")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
            ' Tel2 holds the whole cellphone number, so its code is the first three characters:
            ' "082 123-4567" becomes "0821234567" and the code "082". Shorter values are kept
            ' whole.
            If colvalue.ToString().Length >= 3 Then
                colvalue = colvalue.ToString().Substring(0, 3)
            End If

        End If
        colvalue = CheckPersonnelTelephoneCode(colvalue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "PersonnelCellphoneCode", Nothing, Nothing, colvalue)

        ' The same Tel2 value is read a second time for the number part; the code block above
        ' already replaced colvalue.
        colvalue = ds.Tables(0).Rows(rowIndex)("Tel2")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
            ' Uses "> 3", unlike the ">= 3" above, so a value of exactly three characters, such as
            ' "082", is written whole as both code and number. Longer values lose the first three
            ' characters: "0821234567" gives "1234567".
            If colvalue.ToString().Length > 3 Then
                colvalue = colvalue.ToString().Substring(3)
            End If

        End If
        colvalue = CheckPersonnelTelephoneNumber(colvalue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "PersonnelCellphone", Nothing, Nothing, colvalue)
        colvalue = GetItemValue(rowIndex, "EmailAddress")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "PersonnelEmailAddress", Nothing, Nothing, colvalue)
    End Sub
    ''' <summary>
    ''' Writes SGB telephone code, number, cellphone and email for one row. Unlike the personnel
    ''' version, values are only stripped of spaces and dashes and are not passed through the
    ''' telephone check functions.
    ''' </summary>
    Private Sub CreateSGBContactdetails(ByVal rowIndex As Integer)
        Dim colvalue As Object
        colvalue = ds.Tables(0).Rows(rowIndex)("TelCode")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBTelephoneCode", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("TelNumber")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBTelephoneNumber", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("CellPhone")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")

            ' The first three characters are dropped and no cellphone code element is written, so
            ' "082 123 4567" becomes "1234567". Values of three characters or fewer are kept
            ' whole.
            If colvalue.ToString().Length > 3 Then
                colvalue = colvalue.ToString().Substring(3)
            End If
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                                    "SGBCellphoneNumber", Nothing, Nothing, colvalue)
        colvalue = GetItemValue(rowIndex, "Email")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGBEmailAddress", Nothing, Nothing, colvalue)
    End Sub
    ''' <summary>
    ''' Same cleaning as CreateSGBContactdetails; only the element names change to the SGM prefix.
    ''' </summary>
    Private Sub CreateSchoolGovernancememberContactdetails(ByVal rowIndex As Integer)
        Dim colvalue As Object
        colvalue = ds.Tables(0).Rows(rowIndex)("TelCode")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGMTelephoneCode", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("TelNumber")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGMTelephoneNumber", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("CellPhone")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        Else
            colvalue = colvalue.ToString.Trim.Replace(" ", "")
            colvalue = colvalue.ToString.Trim.Replace("-", "")

            ' As in the SGB version, only the part after the first three characters is kept for
            ' values longer than three.
            If colvalue.ToString().Length > 3 Then
                colvalue = colvalue.ToString().Substring(3)
            End If
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                                    "SGMCellphoneNumber", Nothing, Nothing, colvalue)

        colvalue = GetItemValue(rowIndex, "Email")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "SGMEmailAddress", Nothing, Nothing, colvalue)
    End Sub
    ''' <summary>
    ''' Null or DBNull is replaced with "7", which then falls through to Case Else and stays "7", so
    ''' a missing value and "none" give the same code. Any unrecognised text also gives 7.
    ''' </summary>
    Private Sub CreatePersonnelDisability(rowIndex As Integer)
        Dim colvalue As Object
        colvalue = ds.Tables(0).Rows(rowIndex)("DisabilityStatus")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = "7"
        End If
        Select Case colvalue.ToString().ToLower()
            Case "sight"
                colvalue = "1"
            Case "hearing"
                colvalue = "2"
            Case "physical"
                colvalue = "3"
            Case "multiple"
                colvalue = "4"
            Case "epilepsy"
                colvalue = "5"
            Case "other"
                colvalue = "6"
            Case "none"
                colvalue = "7"
            Case Else
                colvalue = "7"
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "DisabilityStatusID", Nothing, Nothing, colvalue)
        ' OtherDisability is always written as an empty element; no column feeds it.
        colvalue = ""
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "OtherDisability", Nothing, Nothing, colvalue)

    End Sub
    ''' <summary>
    ''' Removes "/" and "-" from the value's string form, so text such as "2019/07/01" becomes
    ''' "20190701". Null or DBNull gives an empty DateRegistered element.
    ''' </summary>
    Private Sub CreatePersonnelDateRegisteredAtSchool(columnValue As Object)
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = ""
        Else
            columnValue = columnValue.ToString().Replace("/", "")
            columnValue = columnValue.Replace("-", "")

        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                        "DateRegistered", Nothing, Nothing, columnValue)
    End Sub
    ''' <summary>
    ''' YearsExperience is written unmapped. Actual and Acting use the same lowercase position
    ''' table, and anything unmatched, including null, becomes 7, the same code as "other".
    ''' </summary>
    Private Sub CreatePersonnelPostDetails(rowIndex As Integer)
        Dim colvalue As Object
        colvalue = GetItemValue(rowIndex, "YearsExperience")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                "YearsExperience", Nothing, Nothing, colvalue)

        colvalue = ds.Tables(0).Rows(rowIndex)("Actual")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        End If
        ' Matching is lowercase but not trimmed, so "HOD" maps to 3 while "HOD " with a trailing
        ' space maps to 7.
        Select Case colvalue.ToString().ToLower()
            Case "principal"
                colvalue = "1"
            Case "deputy principal"
                colvalue = "2"
            Case "hod"
                colvalue = "3"
            Case "educator"
                colvalue = "4"
            Case "sne educator"
                colvalue = "5"
            Case "remedial educator"
                colvalue = "6"
            Case "other"
                colvalue = "7"
            Case Else
                colvalue = "7"
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "ActualPositionID", Nothing, Nothing, colvalue)


        colvalue = ds.Tables(0).Rows(rowIndex)("Acting")
        If colvalue Is Nothing Or colvalue Is DBNull.Value Then
            colvalue = ""
        End If
        ' Same table as ActualPositionID. An empty Acting column therefore writes 7 rather than an
        ' empty element.
        Select Case colvalue.ToString().ToLower()
            Case "principal"
                colvalue = "1"
            Case "deputy principal"
                colvalue = "2"
            Case "hod"
                colvalue = "3"
            Case "educator"
                colvalue = "4"
            Case "sne educator"
                colvalue = "5"
            Case "remedial educator"
                colvalue = "6"
            Case "other"
                colvalue = "7"
            Case Else
                colvalue = "7"
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                    "ActingPositionID", Nothing, Nothing, colvalue)
    End Sub
    ''' <summary>
    ''' Only the two-digit texts "01" to "05" map; "05" gives 4, the same as "04". Values without
    ''' the leading zero, such as "1", and null both write an empty PostLevelID.
    ''' </summary>
    Private Sub CreatePostLevel(columnValue As Object)
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = ""
        End If
        Select Case columnValue
            Case "01"
                columnValue = "1"
            Case "02"
                columnValue = "2"
            Case "03"
                columnValue = "3"
            Case "04"
                columnValue = "4"
            Case "05"
                columnValue = "4"
            Case Else
                columnValue = ""
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1,
                            "PostLevelID", Nothing, Nothing, columnValue)
    End Sub
End Class

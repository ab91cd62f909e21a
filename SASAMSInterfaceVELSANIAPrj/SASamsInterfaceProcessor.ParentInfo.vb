' Builds the ParentInformation part of the SA-SAMS XML export for one learner, adding one Record
' per parent with fixed-length clamping and warnings written to writestream. The parent builders
' add elements through the shared xmlp helper under the shared topLayoutNode0, and repoint
' topLayoutNode3 at each new Record so that every later child, including those added by
' CreateParentAddress and CreateParentSGBDetails, lands inside it. The telephone check functions
' trim codes to 4 and numbers to 13 characters. CheckIfUserInSchoolLastYear turns a nullable grade
' value into a grade id and a flag.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Math

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Emits the parent records for the learner whose id is learnerID, reading from the in-memory
    ''' GeneralParentDetailsList. Fields are mapped to ids through the Get* lookup functions, and
    ''' over-long text fields are cut to their limit after a warning naming learnerFirstName.
    ''' </summary>
    Private Sub CreateParentInfoSection(ByVal transactionCategoryId As Integer, ByVal learnerID As Integer, ByVal yearNow As String, ByVal luritsNumber As String, ByVal learnerFirstName As String)
        ' Only transaction categories 4, 5, 7, 8, 10 and 12 get a parent section. Any other
        ' category returns without adding anything.
        If transactionCategoryId = "4" Or transactionCategoryId = "5" Or transactionCategoryId = "7" Or transactionCategoryId = "8" Or transactionCategoryId = "10" Or transactionCategoryId = "12" Then
            Dim columnValue As Object
            Dim parentID As String
            Dim parentDetail As ParentDetails

            ' Each list entry whose LearnerID matches produces its own ParentInformation/Record
            ' block. Two matching parents give two blocks, and no match gives none.
            For Each row As ParentDetails In GeneralParentDetailsList
                parentDetail = CType(row, ParentDetails)

                'Check if the parent's LearnerID is for this learner
                If parentDetail.LearnerID = learnerID Then

                    ' topLayoutNode3 is first set to the new ParentInformation node and then to
                    ' its Record child, so all following elements for this parent attach to the
                    ' Record. The order of the addChildOfChild calls fixes the element order in
                    ' the output.
                    topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "ParentInformation", Nothing, Nothing, Nothing)
                    topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)

                    ' The raw title goes through GetLearnerParentTitle first, so the length check
                    ' applies to the looked-up value rather than the stored title.
                    columnValue = parentDetail.Title
                    columnValue = GetLearnerParentTitle(columnValue)

                    ' A title longer than 5 characters is cut to its first 2 characters, not to 5.
                    ' For example, a 7-character value "Doctors" becomes "Do".
                    If columnValue.ToString.Length > 5 Then
                        writestream.WriteLine("WARNING FOR SA-SAMS The parent  title '" & columnValue & "' is invalid: Readjust to a title (learner name = " & learnerFirstName & ")")
                        columnValue = columnValue.ToString.Substring(0, 2)
                    End If

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentTitleID", Nothing, Nothing, columnValue)
                    columnValue = parentDetail.ParentSurname
                    ' Surnames are limited to 50 characters. A 60-character surname keeps
                    ' characters 0 to 49, and the full value is written in the warning first.
                    If columnValue.ToString.Length > 50 Then
                        writestream.WriteLine("WARNING FOR SA-SAMS The parent  surname '" & columnValue & "' is invalid: Readjust to a surname (learner name = " & learnerFirstName & ")")
                        columnValue = columnValue.ToString.Substring(0, 50)
                    End If

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentSurname", Nothing, Nothing, columnValue)
                    columnValue = parentDetail.Initials
                    ' Initials longer than 5 characters keep the first 5. For example, "ABCDEFG"
                    ' becomes "ABCDE".
                    If columnValue.ToString.Length > 5 Then
                        writestream.WriteLine("WARNING FOR SA-SAMS The parent initials '" & columnValue & "' is invalid: Readjust to correct length of not more than 5 characters (learner name = " & learnerFirstName & ")")
                        columnValue = columnValue.ToString.Substring(0, 5)
                    End If

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentInitials", Nothing, Nothing, columnValue)
                    columnValue = GetGenderId(parentDetail.Gender)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentGenderID", Nothing, Nothing, columnValue)
                    columnValue = GetRaceId(parentDetail.Race)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentPopulationGroupID", Nothing, Nothing, columnValue)
                    columnValue = GetLanguageID(parentDetail.HomeLanguage)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentHomeLanguageID", Nothing, Nothing, columnValue)
                    columnValue = parentDetail.ParentIDNumber
                    ' ID numbers are limited to 13 characters. A 15-character value keeps its
                    ' first 13, and shorter values pass through unchanged.
                    If columnValue.ToString.Length > 13 Then
                        writestream.WriteLine("WARNING FOR SA-SAMS The parent id number '" & columnValue & "' is invalid: Readjust to a correct id number length (learner name = " & learnerFirstName & ")")
                        columnValue = columnValue.ToString.Substring(0, 13)
                    End If

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentIDNumber", Nothing, Nothing, columnValue)
                    columnValue = GetLearnerParentRelationShip(parentDetail.RelationShip)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "RelationshipToLearnerID", Nothing, Nothing, columnValue)
                    ' The third telephone pair is written as the cellphone, the first pair as home
                    ' and the second pair as work. Each code and number is normalised by
                    ' GetTelephoneNumbers before its length check.
                    columnValue = GetTelephoneNumbers(parentDetail.ThirdTelephoneCode)
                    columnValue = CheckTelephoneCode(columnValue, learnerFirstName)

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentCellphoneCode", Nothing, Nothing, columnValue)
                    columnValue = GetTelephoneNumbers(parentDetail.ThirdTelephoneNumber)
                    columnValue = CheckTelephoneNumber(columnValue, learnerFirstName)

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentCellphone", Nothing, Nothing, columnValue)
                    columnValue = GetTelephoneNumbers(parentDetail.FirstTelephoneCode)
                    columnValue = CheckTelephoneCode(columnValue, learnerFirstName)

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentHomeTelephoneCode", Nothing, Nothing, columnValue)

                    columnValue = GetTelephoneNumbers(parentDetail.FirstTelephoneNumber)
                    columnValue = CheckTelephoneNumber(columnValue, learnerFirstName)

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentHomeTelephone", Nothing, Nothing, columnValue)

                    columnValue = GetTelephoneNumbers(parentDetail.SecondTelephoneCode)
                    columnValue = CheckTelephoneCode(columnValue, learnerFirstName)

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentWorkTelephoneCode", Nothing, Nothing, columnValue)
                    columnValue = GetTelephoneNumbers(parentDetail.SecondTelephoneNumber)
                    columnValue = CheckTelephoneNumber(columnValue, learnerFirstName)

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentWorkTelephone", Nothing, Nothing, columnValue)
                    columnValue = GetMaritalStatus(parentDetail.MaritalStatus)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentMaritalStatusID", Nothing, Nothing, columnValue)

                    ' Called while topLayoutNode3 still points at this parent's Record, between
                    ' the marital status and email elements.
                    CreateParentAddress(parentDetail)

                    columnValue = parentDetail.EmailAddress

                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentEmailAddress", Nothing, Nothing, columnValue)

                    parentID = parentDetail.ParentID

                    ' Called once per emitted parent, after ParentIDNumber has been added to the
                    ' current Record.
                    xmlp.encryptXML("ParentIDNumber", "lurits")

                    'Move to the next row to get other parents

                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Same record layout as CreateParentInfoSection, but the parents come from a
    ''' Parent_Child/Parent_Info join run through getRows, and the values are read by row index with
    ''' GetItemValue. No address block is added here.
    ''' </summary>
    Private Sub CreateParentInfoSectionOld(ByVal transactionCategoryId As Integer, ByVal learnerID As Integer, ByVal yearNow As String, ByVal luritsNumber As String, ByVal learnerFirstName As String)
        If transactionCategoryId = "4" Or transactionCategoryId = "5" Or transactionCategoryId = "7" Or transactionCategoryId = "8" Or transactionCategoryId = "10" Or transactionCategoryId = "12" Then
            ' The shared ds is kept in dsPrevious before getRows runs and is put back after the
            ' loop. This lets the caller keep iterating its own ds while this method works on the
            ' parent rows.
            dsPrevious = ds
            ' Matches Parent_Child rows on ChildId, so a learner linked to several parents yields
            ' one row, and one Record, per link.
            sql = "  select * from Parent_Child as pc INNER JOIN  Parent_Info as pi ON pc.ParentID = pi.ParentID  where ChildId = " & learnerID
            getRows(sql)
            Dim columnValue As Object
            Dim parentID As String

            ' The loop reads ds.Tables(0) as it stands after getRows. Zero rows means no
            ' ParentInformation block is written.
            For row As Integer = 0 To ds.Tables(0).Rows.Count - 1
                'Create the parent record
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "ParentInformation", Nothing, Nothing, Nothing)
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
                columnValue = GetItemValue(row, "Title")

                columnValue = GetLearnerParentTitle(columnValue)

                If columnValue.ToString.Length > 5 Then
                    writestream.WriteLine("WARNING FOR SA-SAMS The parent  title '" & columnValue & "' is invalid: Readjust to a title (learner name = " & learnerFirstName & ")")
                    columnValue = columnValue.ToString.Substring(0, 2)
                End If

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentTitleID", Nothing, Nothing, columnValue)
                columnValue = GetItemValue(row, "SName")
                If columnValue.ToString.Length > 50 Then
                    writestream.WriteLine("WARNING FOR SA-SAMS The parent  surname '" & columnValue & "' is invalid: Readjust to a surname (learner name = " & learnerFirstName & ")")
                    columnValue = columnValue.ToString.Substring(0, 50)
                End If

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentSurname", Nothing, Nothing, columnValue)
                columnValue = GetItemValue(row, "Initials")
                If columnValue.ToString.Length > 5 Then
                    writestream.WriteLine("WARNING FOR SA-SAMS The parent initials '" & columnValue & "' is invalid: Readjust to correct length of not more than 5 characters (learner name = " & learnerFirstName & ")")
                    columnValue = columnValue.ToString.Substring(0, 5)
                End If

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentInitials", Nothing, Nothing, columnValue)
                columnValue = GetGenderId(GetItemValue(row, "Gender"))
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentGenderID", Nothing, Nothing, columnValue)
                columnValue = GetRaceId(GetItemValue(row, "Race"))
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentPopulationGroupID", Nothing, Nothing, columnValue)
                columnValue = GetLanguageID(GetItemValue(row, "Homelanguage"))
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentHomeLanguageID", Nothing, Nothing, columnValue)
                columnValue = GetItemValue(row, "IDNumber")
                If columnValue.ToString.Length > 13 Then
                    writestream.WriteLine("WARNING FOR SA-SAMS The parent id number '" & columnValue & "' is invalid: Readjust to a correct id number length (learner name = " & learnerFirstName & ")")
                    columnValue = columnValue.ToString.Substring(0, 13)
                End If

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentIDNumber", Nothing, Nothing, columnValue)
                columnValue = GetLearnerParentRelationShip(GetItemValue(row, "RelShip"))
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "RelationshipToLearnerID", Nothing, Nothing, columnValue)
                ' Telephone columns are read straight from ds.Tables(0).Rows(row) instead of
                ' through GetItemValue. Tel3 maps to the cellphone, Tel1 to home and Tel2 to work,
                ' the same as in the list-based builder.
                columnValue = GetTelephoneNumbers(ds.Tables(0).Rows(row)("Tel3Code"))
                columnValue = CheckTelephoneCode(columnValue, learnerFirstName)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentCellphoneCode", Nothing, Nothing, columnValue)
                columnValue = GetTelephoneNumbers(ds.Tables(0).Rows(row)("Tel3"))
                columnValue = CheckTelephoneNumber(columnValue, learnerFirstName)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentCellphone", Nothing, Nothing, columnValue)
                columnValue = GetTelephoneNumbers(ds.Tables(0).Rows(row)("Tel1Code"))
                columnValue = CheckTelephoneCode(columnValue, learnerFirstName)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentHomeTelephoneCode", Nothing, Nothing, columnValue)

                columnValue = GetTelephoneNumbers(ds.Tables(0).Rows(row)("Tel1"))
                columnValue = CheckTelephoneNumber(columnValue, learnerFirstName)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentHomeTelephone", Nothing, Nothing, columnValue)

                columnValue = GetTelephoneNumbers(ds.Tables(0).Rows(row)("Tel2Code"))
                columnValue = CheckTelephoneCode(columnValue, learnerFirstName)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentWorkTelephoneCode", Nothing, Nothing, columnValue)
                columnValue = GetTelephoneNumbers(ds.Tables(0).Rows(row)("Tel2"))
                columnValue = CheckTelephoneNumber(columnValue, learnerFirstName)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentWorkTelephone", Nothing, Nothing, columnValue)
                columnValue = GetMaritalStatus(GetItemValue(row, "maritalstatus"))
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentMaritalStatusID", Nothing, Nothing, columnValue)

                columnValue = GetItemValue(row, "Email")

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentEmailAddress", Nothing, Nothing, columnValue)

                parentID = GetItemValue(row, "pi.ParentID")

                xmlp.encryptXML("ParentIDNumber", "lurits")
            Next
            ' Restores the dataset saved in dsPrevious.
            ds = dsPrevious
        End If
    End Sub

    ''' <summary>
    ''' Appends SGB membership elements to whatever Record topLayoutNode3 currently points at, so it
    ''' must be called after a parent Record has been created. Only parentID is used to find the
    ''' member.
    ''' </summary>
    Private Sub CreateParentSGBDetails(ByVal rowIndex1 As Integer, ByVal parentID As Integer)
        Dim foundSGBDetail As Boolean
        Dim columnValue As Object
        Dim membershipStatus As String

        membershipStatus = String.Empty
        foundSGBDetail = False
        ' An empty SGBMemberDetailList skips the search and goes straight to the default details.
        If SGBMemberDetailList.Count > 0 Then
            For Each row As SGBMemberDetails In SGBMemberDetailList
                ' A member matches only when its type equals "Parent\Guardian" (ignoring case
                ' under the current culture) and its LinkID equals parentID.
                If String.Equals(row.TypeOfMember, "Parent\Guardian", StringComparison.CurrentCultureIgnoreCase) And row.LinkID = parentID Then
                    foundSGBDetail = True
                    columnValue = GetTypeOfMemberID(row.TypeOfMember)
                    ' membershipStatus holds the GetTypeOfMemberID result, not row.MembershipStatus, so
                    ' the "8" test below is made on that id.
                    membershipStatus = columnValue
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TypeOfMemberID", Nothing, Nothing, columnValue)

                    'DATE ELECTED/APPOINTED
                    columnValue = row.DateElected
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "DateElected", Nothing, Nothing, columnValue)
                    'CAPACITY
                    columnValue = GetCapacityID(row.Capacity)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBCapacityID", Nothing, Nothing, columnValue)
                    'STATUS OF MEMBER
                    columnValue = row.MembershipStatus

                    'If user is deceased use default value
                    If (membershipStatus = "8") Then
                        ' When the member-type id is "8", the status is always written as "3" and
                        ' the stored MembershipStatus is ignored.
                        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBStatusID", Nothing, Nothing, "3")
                    Else
                        ' Any other status maps "A" (in either case) to 1 and everything else,
                        ' including an empty string, to 2. For example, "a" gives 1 and "I" gives
                        ' 2.
                        columnValue = IIf(columnValue.ToString.Equals("A", StringComparison.InvariantCultureIgnoreCase), 1, 2)
                        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBStatusID", Nothing, Nothing, columnValue)
                    End If

                    'LEVEL OF EDUCATION
                    columnValue = row.EdLevel
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LevelOfEducationID", Nothing, Nothing, columnValue)
                    'TERM ENDS
                    columnValue = row.TermEnds
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBTermEnds", Nothing, Nothing, columnValue)
                    'DATE RESIGNED
                    columnValue = row.DateResigned
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SGBDateResigned", Nothing, Nothing, columnValue)
                    ' Only the first matching member is written, so duplicate matches for the same
                    ' parent do not add a second set of elements.
                    Exit For
                End If
            Next
        End If

        ' When no member matched, DefaultParentSGBDetails supplies the SGB elements so the Record
        ' still gets them.
        If Not foundSGBDetail Then
            DefaultParentSGBDetails()
        End If
    End Sub

    ''' <summary>
    ''' Checks a parent telephone number against the 13-character limit. Whitespace is removed
    ''' before measuring, but the value that gets cut and returned is the original.
    ''' </summary>
    Private Function CheckTelephoneNumber(ByVal columnValue As Object, ByVal learnerFirstName As String) As Object
        Dim replaceWhitespace As New System.Text.RegularExpressions.Regex("\s")
        Dim newnumber As String

        ' The length is measured on the whitespace-free copy, so "012 345 6789" counts as 10 and
        ' passes. A value over 13 characters without spaces is cut to its first 13 characters
        ' including any spaces, and newnumber itself is never returned.
        newnumber = replaceWhitespace.Replace(columnValue, String.Empty)
        If newnumber.Length > 13 Then
            writestream.WriteLine("WARNING FOR SA-SAMS The parent telephone  is incorrect length '" & columnValue & "' is invalid: Readjust to a  telephone code length (learner name = " & learnerFirstName & ")")
            columnValue = columnValue.ToString.Substring(0, 13)
        End If

        Return columnValue
    End Function

    ''' <summary>
    ''' Same 13-character rule as CheckTelephoneNumber, but the warning names personnelType and
    ''' personnelName instead of a learner.
    ''' </summary>
    Private Function CheckPersonnelTelephoneNumber(ByVal columnValue As Object, ByVal personnelName As String, ByVal personnelType As String) As Object
        Dim replaceWhitespace As New System.Text.RegularExpressions.Regex("\s")
        Dim newnumber As String

        newnumber = replaceWhitespace.Replace(columnValue, String.Empty)
        If newnumber.Length > 13 Then
            writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " telephone  is incorrect length '" & columnValue & "' is invalid: Readjust to a  telephone code length (" & personnelType & " name = " & personnelName & ")")
            columnValue = columnValue.ToString.Substring(0, 13)
        End If

        Return columnValue
    End Function


    ''' <summary>
    ''' Personnel version of CheckTelephoneCode: a 4-character limit measured without whitespace,
    ''' with personnelType and personnelName in the warning.
    ''' </summary>
    Private Function CheckPersonnelTelephoneCode(ByVal columnValue As Object, ByVal personnelName As String, ByVal personnelType As String) As Object
        Dim replaceWhitespace As New System.Text.RegularExpressions.Regex("\s")
        Dim newnumber As String

        newnumber = replaceWhitespace.Replace(columnValue, String.Empty)
        If newnumber.Length > 4 Then
            writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " telephone code is incorrect length '" & columnValue & "' is invalid: Readjust to a correct  telephone code length (" & personnelType & " name = " & personnelName & ")")
            columnValue = columnValue.ToString.Substring(0, 4)
        End If

        Return columnValue
    End Function


    ''' <summary>
    ''' Limits a parent telephone code to 4 characters, measured after removing whitespace.
    ''' </summary>
    Private Function CheckTelephoneCode(ByVal columnValue As Object, ByVal learnerFirstName As String) As Object
        Dim replaceWhitespace As New System.Text.RegularExpressions.Regex("\s")
        Dim newnumber As String

        newnumber = replaceWhitespace.Replace(columnValue, String.Empty)
        ' For example, "0 1 2 3 4" strips to "01234", which is 5 characters and fails. The
        ' returned value is the first 4 characters of the original, "0 1 ".
        If newnumber.Length > 4 Then
            writestream.WriteLine("WARNING FOR SA-SAMS The parent telephone code is incorrect length '" & columnValue & "' is invalid: Readjust to a correct  telephone code length (learner name = " & learnerFirstName & ")")
            columnValue = columnValue.ToString.Substring(0, 4)
        End If

        Return columnValue
    End Function


    ''' <summary>
    ''' Returns both results through ByRef parameters. A Nothing or DBNull value only sets
    ''' inSchoolLastYear to False and leaves gradeId at the caller's value.
    ''' </summary>
    Private Sub CheckIfUserInSchoolLastYear(ByRef inSchoolLastYear As Boolean, ByRef gradeId As Integer, ByVal columnValue As Object)
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            inSchoolLastYear = False
        Else
            ' CInt throws on a value that cannot be converted to an integer. Only a grade id above
            ' 1 counts as being in school last year, so 3 gives True while 1 or 0 gives False.
            gradeId = CInt(columnValue)
            If gradeId > 1 Then
                inSchoolLastYear = True
            Else
                inSchoolLastYear = False
            End If
        End If
    End Sub


End Class

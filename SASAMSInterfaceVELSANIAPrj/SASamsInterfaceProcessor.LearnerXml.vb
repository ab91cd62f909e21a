' Writes the learner portion of an XML export, one row of the first table in ds at a time, by
' appending child elements under topLayoutNode1 through xmlp.addChildOfChild. CreateLearnerXmlFile
' chooses which sections to emit from the transaction category and calls the section builders in a
' fixed order, and that order is the element order in the output. Small mapper functions turn
' free-text column values into numeric code strings and fall back to a default when the value is
' empty or unrecognised. The address builders cut overlong values to a field limit and write a
' warning line to writestream before emitting them. nextLayoutNode1, topLayoutNode1, xmlp, ds and
' writestream are class-level state shared by every builder here.
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net.Mail

Partial Public Class SASamsInterfaceProcessor
#Region "database portal"

    ''' <summary>
    ''' Emits the learner elements for one row. currentYear is the clock year as a four-digit string
    ''' and is handed to every year-scoped helper. Categories 4, 5, 7, 8, 10 and 12 produce the full
    ''' learner record, 9 and 11 produce only leaving details, and any other category produces
    ''' nothing.
    ''' </summary>
    Private Sub CreateLearnerXmlFile(ByVal transactionCategoryId As String, _
                       ByRef rowIndex As Integer, ByRef learnerID As String, ByRef luritsNumber As String, _
                       ByRef rowIndexPerformance As Integer)
        Dim currentYear As String
        Dim isLearnerInSchoolLastYear As Boolean
        Dim gradeId As Integer
        Dim accessionNumber As String
        Dim className As String
        Dim pregnancyDateFrom As String
        Dim pregnancyDateTo As String
        Dim otherActivities As String
        Dim columnValue As Object
        currentYear = Format(DateTime.Now(), "yyyy")
        Select Case transactionCategoryId
            Case "4", "5", "7", "8", "10", "12"
                CreatePersonalInformationNodes(rowIndex)
                ' The first name is read once so the address and parent helpers can put it in
                ' their warning lines.
                Dim learnerFirstName As String = GetItemValue(rowIndex, "FName")
                CreateAddress(rowIndex, learnerFirstName)
                CreateLearnerContacts(rowIndex)
                columnValue = GetItemValue(rowIndex, "DeceasedParent")
                ' The raw DeceasedParent value is replaced by the code that GetOrphanID returns
                ' before the OrphanID element is written.
                columnValue = GetOrphanID(columnValue)

                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OrphanID", Nothing, Nothing, columnValue) 'Code
                'to create parent information section
                CreateParentInfoSection(transactionCategoryId, learnerID, currentYear, IIf(transactionCategoryId = "4", "", luritsNumber), learnerFirstName)

                'create previous school details
                columnValue = ds.Tables(0).Rows(rowIndex).Item("Grade")
                ' gradeId starts at zero and is read by GetAtSchoolLastYearID and
                ' CreateOtherLearnerInfoNodes below, so this call has to come before them.
                CheckIfUserInSchoolLastYear(isLearnerInSchoolLastYear, gradeId, columnValue)
                ' This read goes straight to ds.Tables(0) instead of GetItemValue, so a DBNull
                ' cell reaches GetAtSchoolLastYearID unchanged.
                columnValue = ds.Tables(0).Rows(rowIndex).Item("PreviousPlacementofSchool")
                columnValue = GetAtSchoolLastYearID(columnValue, gradeId)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AtSchoolLastYearID", Nothing, Nothing, columnValue)
                'Create other information section
                CreateOtherLearnerInfoNodes(rowIndex, gradeId, currentYear, luritsNumber, transactionCategoryId)


                CreateBarriersToLearningID(learnerID, rowIndex)

                CreateLanguages(rowIndex)
                CreateDateRegisteredAtSchool(rowIndex)

                'Accession Number
                columnValue = GetItemValue(rowIndex, "AccessionNo")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AccessionNo", Nothing, Nothing, columnValue)

                'grade id                                
                CreateGradeID(rowIndex)
                className = ds.Tables(0).Rows(rowIndex).Item("Class")
                ' Class details come from the same row. className is read here before that call.
                GetClassDetails(rowIndex)

                'lsne status id
                CreateLSENStatusID(rowIndex)

                ' The literal "0" is the value given to every default other-language node.
                columnValue = "0"
                DefaultOtherLanguageNodesToZeroValue(columnValue)

                'other activities
                otherActivities = String.Empty

                'number of years in grade
                columnValue = GetItemValue(rowIndex, "GradeYears")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NumberOfYearsInGrade", Nothing, Nothing, columnValue)

                'passport num
                columnValue = GetItemValue(rowIndex, "ForeignID")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PassportNumber", Nothing, Nothing, columnValue)

                'country of residence
                columnValue = GetItemValue(rowIndex, "CountryResidence")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CountryResidence", Nothing, Nothing, columnValue)

                'other language 
                columnValue = GetItemValue(rowIndex, "OtherLanguage")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherLanguage", Nothing, Nothing, columnValue)

                ' These categories carry a LURITS number, so the history sections that follow are
                ' queried with luritsNumber. Category 4 takes its own branch below with an empty
                ' number.
                If transactionCategoryId = "5" Or transactionCategoryId = "7" Or transactionCategoryId = "10" _
                  Or transactionCategoryId = "8" Or transactionCategoryId = "12" Then ' iftransactioncateg

                    'pregnancy time off id
                    columnValue = GetItemValue(rowIndex, "AccessionNo")
                    ' The accession number is the lookup key for pregnancy leave. Both dates stay
                    ' empty strings unless GetPregnancyDetails fills them, so the two elements are
                    ' written even when no leave is recorded.
                    accessionNumber = columnValue
                    pregnancyDateFrom = String.Empty
                    pregnancyDateTo = String.Empty
                    GetPregnancyDetails(accessionNumber, pregnancyDateFrom, pregnancyDateTo)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PregnancyTimeOffFrom", Nothing, Nothing, pregnancyDateFrom)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PregnancyTimeOffTo", Nothing, Nothing, pregnancyDateTo)
                    ' Only category 8 gets a Password element, and it is always empty.
                    If transactionCategoryId = "8" Then
                        columnValue = ""
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Password", Nothing, Nothing, columnValue)
                    End If

                    ' Element order in this branch is DatePromoted, SportHouseGroup, extra-mural,
                    ' subjects, disciplinary, absenteeism, SBA marks, ANA marks.
                    CreateDatePromoted(learnerID)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SportHouseGroup", Nothing, Nothing, GetItemValue(rowIndex, "SportGroup"))
                    ExtraMuralNewLearners(learnerID, luritsNumber, currentYear)


                    'subject id
                    CreateSubjectIdUsingLuritsCode(currentYear, learnerID, luritsNumber)
                    'disciplinary id
                    CreateDisciplinary(currentYear, learnerID, luritsNumber)
                    'LearnerAbsenteeismRecord Node
                    CreateLearnerAbsenteeism(currentYear, learnerID, luritsNumber)
                    'sba marks
                    CreateSBAMarks(learnerID, luritsNumber, currentYear)

                    'ana marks
                    CreateLearnerANAMarks(learnerID, luritsNumber)
                End If  'if transactioncateg

                ' Category 4 passes String.Empty wherever the other branch passes luritsNumber,
                ' and it also skips pregnancy, promotion and extra-mural data. OtherActivities is
                ' written only here and is always empty, because otherActivities is set to
                ' String.Empty above. SportHouseGroup here comes after the subject nodes instead
                ' of before them.
                If transactionCategoryId = "4" Then 'iftransaction category
                    'subject id
                    CreateSubjectIdUsingLuritsCode(currentYear, learnerID, String.Empty)


                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherActivities", Nothing, Nothing, otherActivities)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SportHouseGroup", Nothing, Nothing, GetItemValue(rowIndex, "SportGroup"))
                    'disciplinary id
                    CreateDisciplinary(currentYear, learnerID, String.Empty)
                    'LearnerAbsenteeismRecord Node
                    CreateLearnerAbsenteeism(currentYear, learnerID, String.Empty)
                    'sba marks
                    CreateSBAMarks(learnerID, String.Empty, currentYear)

                    'ana marks for term 4
                    CreateLearnerANAMarks(learnerID, String.Empty)
                End If 'if transaction category


            ' Leaving categories emit only the reason-left and mortality nodes, with no personal
            ' or address data.
            Case "9", "11"
                CreateReasonLeftAndMortalityID(rowIndex)
        End Select
    End Sub

    ''' <summary>
    ''' Lower-cases the value, so "Immigrant" and "IMMIGRANT" both give "1". Nothing, DBNull, "SA
    ''' Citizen" and any other text give "0".
    ''' </summary>
    Private Function GetImmigrantID(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        Else
            Dim colValue As String = columnValue.ToString().ToLower
            If (colValue = "sa citizen") Then
                columnValue = "0"
            ElseIf (colValue = "immigrant") Then
                columnValue = "1"
            Else
                columnValue = "0"
            End If
        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Compares case-insensitively, so "Y" or "y" gives "1". "N", empty, Nothing, DBNull and
    ''' anything else give "0".
    ''' </summary>
    Private Function GetNameDiacriticsID(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        Else
            Dim colValue As String = columnValue.ToString().ToLower
            If (colValue = "n") Then
                columnValue = "0"
            ElseIf (colValue = "y") Then
                columnValue = "1"
            Else
                columnValue = "0"
            End If
        End If
        Return columnValue
    End Function
    ''' <summary>
    ''' Removes every slash and dash from a string value, so "12/34-56" becomes "123456". Nothing or
    ''' DBNull becomes an empty string. The Replace calls are late-bound on the Object.
    ''' </summary>
    Private Function GetValidDate(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = ""
        Else
            columnValue = columnValue.Replace("/", "")
            columnValue = columnValue.Replace("-", "")
        End If
        Return columnValue
    End Function
    ''' <summary>
    ''' Lower-cases the value before matching, so "White" gives "4" and "Coloured" gives "2".
    ''' Nothing, DBNull and any unlisted text all fall into code "5".
    ''' </summary>
    Private Function GetPopulationGroupID(ByVal columnValue As Object) As Object
        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "5"
        Else
            Dim colValue As String = columnValue.ToString().ToLower
            If (colValue = "african/black") Then
                columnValue = "1"
            ElseIf (colValue = "coloured") Then
                columnValue = "2"
            ElseIf (colValue = "asian/indian") Then
                columnValue = "3"
            ElseIf (colValue = "white") Then
                columnValue = "4"
            Else
                columnValue = "5"
            End If
        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Builds the same four address elements as CreateAddress but under the Personnel element
    ''' names. The postal code is read from the Code column instead of AddressCode. Lines one to
    ''' three are limited to 50 characters and the postal code to 10.
    ''' </summary>
    Private Sub CreatePersonnelAddress(ByVal rowIndex As Integer, ByVal personnelFirstName As String)
        Dim columnValue As Object
        'Personel address line 1
        columnValue = GetItemValue(rowIndex, "Address1")
        columnValue = GetItemValue(rowIndex, "Address1")
        ' The warning quotes the full original value, then only the first 50 characters are kept.
        ' A 63-character line logs all 63 characters and emits 50. A DBNull cell converts to an
        ' empty string and passes the check.
        If columnValue.ToString().Length > 50 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The personnel  address line 1 '" & columnValue & "' has invalid length: Readjust to a a valid length of 50 characters (personnel name = " & personnelFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 50)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelAddressLine1", Nothing, Nothing, columnValue)
        'Personel Suburb
        ''''Personel address line 2
        columnValue = GetItemValue(rowIndex, "Address2")
        If columnValue.ToString().Length > 50 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The personnel  Suburb '" & columnValue & "' has invalid length: Readjust to a a valid length of 50 characters (personnel name = " & personnelFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 50)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelSuburb", Nothing, Nothing, columnValue)

        'Personel town/city
        columnValue = GetItemValue(rowIndex, "Address3")
        ' The town or city text is emitted as-is under an element whose name ends in ID, with no
        ' mapping to a code.
        If columnValue.ToString().Length > 50 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The personnel  town/city '" & columnValue & "' has invalid length: Readjust to a a valid length of 50 characters (personnel name = " & personnelFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 50)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelTownCityID", Nothing, Nothing, columnValue)

        'Personel postal code
        columnValue = GetItemValue(rowIndex, "Code")
        ' Postal codes have a 10-character limit, so "12345678901" is logged and emitted as
        ' "1234567890".
        If columnValue.ToString().Length > 10 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The personnel   postal code '" & columnValue & "' has invalid length: Readjust to a a valid length of 10 characters (personnel name = " & personnelFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 10)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersonnelPostalCode", Nothing, Nothing, columnValue)

    End Sub


    Private Sub CreateAddress(ByVal rowIndex As Integer, ByVal learnerFirstName As String)
        Dim columnValue As Object
        'Learner address line 1

        columnValue = GetItemValue(rowIndex, "Address1")
        ' An overlong line is logged with its full text before Substring keeps the first 50
        ' characters. The export continues with the shortened value.
        If columnValue.ToString().Length > 50 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The learner  Address Line 1 '" & columnValue & "' has invalid length: Readjust to a a valid length of 50 characters (learner name = " & learnerFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 50)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerAddressLine1", Nothing, Nothing, columnValue)
        'Learner Suburb
        ''''Learner address line 2
        columnValue = GetItemValue(rowIndex, "Address2")
        If columnValue.ToString().Length > 50 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The learner  Suburb '" & columnValue & "' has invalid length: Readjust to a a valid length of 50 characters (learner name = " & learnerFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 50)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Suburb", Nothing, Nothing, columnValue)


        'Learner town/city
        columnValue = GetItemValue(rowIndex, "Address3")
        ' The town or city text is written unmapped to the TownCityID element.
        If columnValue.ToString().Length > 50 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The learner  town/city '" & columnValue & "' has invalid length: Readjust to a a valid length of 50 characters (learner name = " & learnerFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 50)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TownCityID", Nothing, Nothing, columnValue)
        'Learner postal code
        columnValue = GetItemValue(rowIndex, "AddressCode")
        ' The learner postal code comes from the AddressCode column and is limited to 10
        ' characters.
        If columnValue.ToString().Length > 10 Then
            writestream.WriteLine("WARNING FOR SA-SAMS " & "The learner   postal code '" & columnValue & "' has invalid length: Readjust to a a valid length of 10 characters (learner name = " & learnerFirstName & ")")
            columnValue = columnValue.ToString().Substring(0, 10)
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostalCode", Nothing, Nothing, columnValue)

    End Sub
    ''' <summary>
    ''' Each phone element joins a dialling-code column and a number column, with each part passed
    ''' through GetTelephoneNumbers first. If both come back unchanged, "012" and "3456789" give
    ''' "0123456789". String.Concat treats a Nothing part as empty, so a missing code leaves just
    ''' the number.
    ''' </summary>
    Private Sub CreateLearnerContacts(ByVal rowIndex As Integer)
        Dim columnValue As Object
        Dim Telephone1 As Object
        Dim Telephone1Rest As Object
        Dim Telephone2 As Object
        Dim Telephone2Rest As Object
        Dim Cellphone1, Cellphone1Rest As Object
        'Learner home telnumer
        Telephone1 = GetTelephoneNumbers(GetItemValue(rowIndex, "Tel1Code"))
        Telephone1Rest = GetTelephoneNumbers(GetItemValue(rowIndex, "Tel1"))
        columnValue = String.Concat(Telephone1, Telephone1Rest)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerHomeTelNumber", Nothing, Nothing, columnValue)
        'Learner emergency nr
        Telephone2 = GetTelephoneNumbers(GetItemValue(rowIndex, "Tel2Code"))
        Telephone2Rest = GetTelephoneNumbers(GetItemValue(rowIndex, "Tel2"))
        columnValue = String.Concat(Telephone2, Telephone2Rest)
        ' The emergency number is built from Tel2Code and Tel2 in the same way.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerEmergencyNumber", Nothing, Nothing, columnValue)
        'Learner cell phone nr
        Cellphone1 = GetTelephoneNumbers(GetItemValue(rowIndex, "Tel3Code"))
        ' The cellphone number is built from Tel3Code and Tel3 in the same way.
        Cellphone1Rest = GetTelephoneNumbers(GetItemValue(rowIndex, "Tel3"))
        columnValue = String.Concat(Cellphone1, Cellphone1Rest)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerCellphoneNumber", Nothing, Nothing, columnValue)
        'Learner email address
        columnValue = GetItemValue(rowIndex, "email")
        ' The email value is written without any length check or reformatting.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerEmailAddress", Nothing, Nothing, columnValue)

    End Sub

#End Region
End Class

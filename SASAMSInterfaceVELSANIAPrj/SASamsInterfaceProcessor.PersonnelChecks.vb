' Trims personnel text fields to configured lengths, writes address, SGB and staff-leaving
' elements into the XML being built, and preloads extra-mural and ANA mark lists. Every XML write
' goes through xmlp.addChildOfChild onto topLayoutNode1 or topLayoutNode3, so the caller must
' point those nodes at the right parent first. The shared dataset ds is replaced by every getRows
' call, so methods that query save it in dsPrevious and put it back afterwards; this keeps the
' caller's row indexes valid. Because dsPrevious holds only one saved dataset, these save and
' restore pairs cannot be nested.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography

Imports System.ServiceModel
Imports System.Web.Services.Protocols

Imports System.Configuration

Imports System.Security.Cryptography.X509Certificates
Imports SASAMSInterfaceHelpers

Imports System.IO.Stream
Imports System.Data.Odbc


Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Reads the MedAid setting as the limit and uses 100 when it is missing or not an integer. A
    ''' longer value is logged with its untruncated text and cut to its first maxLength characters.
    ''' For example, with a limit of 10, "ABCDEFGHIJKL" becomes "ABCDEFGHIJ". A DBNull value yields
    ''' an empty string, so it passes through unchanged. A negative configured limit makes Substring
    ''' throw.
    ''' </summary>
    Private Function CheckMedicalAidLength(ByVal columnValue As Object, ByVal personnelName As String, ByVal personnelType As String) As Object
        Dim maxLength As Integer = 0
        ' Only "E", in any case, gives "educator"; every other code, including an empty one, gives
        ' "staff member".
        personnelType = CStr(IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "educator", "staff member"))
        If Integer.TryParse(ConfigurationManager.AppSettings.Get("MedAid"), maxLength) Then
            If columnValue.ToString().Length > maxLength Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " medical aid " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 100
            If columnValue.ToString().Length > maxLength Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " medical aid " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If
        ' The result is the original object when it fits, or a truncated String when it does not.
        Return columnValue
    End Function

    ''' <summary>
    ''' Works the same way as CheckMedicalAidLength, but takes its limit from MedAidNoLength and
    ''' falls back to 15. For example, "1234567890123456789" (19 characters) is returned as
    ''' "123456789012345".
    ''' </summary>
    Private Function CheckMedicalAidNumberLength(ByVal columnValue As Object, ByVal personnelName As String, ByVal personnelType As String) As Object
        Dim maxLength As Integer = 0
        personnelType = CStr(IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "educator", "staff member"))
        If Integer.TryParse(ConfigurationManager.AppSettings.Get("MedAidNoLength"), maxLength) Then
            If columnValue.ToString().Length > maxLength Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " medical aid number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 15
            If columnValue.ToString().Length > maxLength Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & " medical aid number " & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " name= " & personnelName & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Applies one limit, PName or a fallback of 50, to both first names and surnames. fieldType is
    ''' appended to the label, so "E" with "surname" is logged as "educator surname".
    ''' </summary>
    Private Function CheckPersonnelFirstNameOrSurnameLength(ByVal columnValue As Object, ByVal personnelType As String, ByVal fieldType As String) As Object
        Dim maxLength As Integer = 0
        personnelType = CStr(IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "educator", "staff member"))
        personnelType = personnelType & " " & fieldType
        If Integer.TryParse(ConfigurationManager.AppSettings.Get("PName"), maxLength) Then
            If columnValue.ToString().Length > maxLength Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " = " & columnValue & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        Else
            maxLength = 50
            If columnValue.ToString().Length > maxLength Then
                writestream.WriteLine("WARNING FOR SA-SAMS The " & personnelType & columnValue & "' is invalid: Readjust to a valid required length of " & maxLength.ToString() & "  (" & personnelType & " = " & columnValue & ")")
                columnValue = columnValue.ToString().Substring(0, maxLength)
            End If
        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Splits pAddress1 on single spaces. Each token that Convert.ToInt32 accepts replaces the
    ''' street number, so the last numeric token wins, and every other token is added to the street
    ''' name after a space. For example, "12 Main Road" gives StreetNo 12 and StreetName " Main
    ''' Road", and "Unit 4 Block 7" gives StreetNo 7 and StreetName " Unit Block". If no token is
    ''' numeric, StreetNo stays an empty string.
    ''' </summary>
    Private Sub CreateSGBAddress(ByVal rowIndex As Integer)
        Dim itemValue As Object = GetItemValue(rowIndex, "pAddress1")
        If itemValue.ToString().Trim().Length > 0 Then
            Dim streetName As Object
            Dim index As Integer
            ' splitString is a class-level field, so this call overwrites whatever another method
            ' left in it.
            splitString = itemValue.ToString().Split(" "c)
            itemValue = ""
            streetName = ""
            For index = 0 To splitString.Length - 1
                Try
                    ' A double space produces an empty token, which fails conversion and adds an
                    ' extra space to the street name.
                    itemValue = Convert.ToInt32(splitString(index))
                Catch ex As Exception
                    streetName = streetName & " " & splitString(index)
                End Try
            Next
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNo", Nothing, Nothing, itemValue)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", Nothing, Nothing, streetName)
        Else
            ' A blank or whitespace-only first line still writes both elements, empty, so the
            ' element order stays fixed.
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNo", Nothing, Nothing, "")
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", Nothing, Nothing, "")
        End If
        ' Suburb, town and postal code are written from the row even when the first address line
        ' is empty.
        itemValue = GetItemValue(rowIndex, "pAddress2")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Suburb", Nothing, Nothing, itemValue)
        itemValue = GetItemValue(rowIndex, "pAddress3")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TownCityID", Nothing, Nothing, itemValue)
        itemValue = GetItemValue(rowIndex, "pAddressCode")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostalCode", Nothing, Nothing, itemValue)
    End Sub

    ''' <summary>
    ''' Produces the same StreetNo, StreetName, Suburb, TownCityID and PostalCode elements as
    ''' CreateSGBAddress, using the same number-splitting rule on pAddress1.
    ''' </summary>
    Private Sub CreateSchoolGovernanceAddress(ByVal rowIndex As Integer)
        Dim itemValue As Object = GetItemValue(rowIndex, "pAddress1")
        If itemValue.ToString().Trim().Length > 0 Then
            Dim streetName As Object
            Dim index As Integer
            splitString = itemValue.ToString().Split(" "c)
            itemValue = ""
            streetName = ""
            For index = 0 To splitString.Length - 1
                Try
                    itemValue = Convert.ToInt32(splitString(index))
                Catch ex As Exception
                    streetName = streetName & " " & splitString(index)
                End Try
            Next
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNo", Nothing, Nothing, itemValue)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", Nothing, Nothing, streetName)
        Else
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNo", Nothing, Nothing, "")
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", Nothing, Nothing, "")
        End If
        itemValue = GetItemValue(rowIndex, "pAddress2")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Suburb", Nothing, Nothing, itemValue)
        itemValue = GetItemValue(rowIndex, "pAddress3")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TownCityID", Nothing, Nothing, itemValue)
        itemValue = GetItemValue(rowIndex, "pAddressCode")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostalCode", Nothing, Nothing, itemValue)
    End Sub

    ''' <summary>
    ''' Matches the capacity text without regard to case but without trimming, so "Member " with a
    ''' trailing space and any unlisted or empty text all give "6".
    ''' </summary>
    Private Function GetCapacityID(ByVal columnValue As Object) As Object
        Select Case columnValue.ToString().ToLower()
            Case "member"
                Return "1"
            Case "chairperson"
                Return "2"
            Case "treasurer"
                Return "3"
            Case "deputy chairperson"
                Return "4"
            Case "secretary"
                Return "5"
            Case Else
                Return "6"
        End Select
    End Function

    ''' <summary>
    ''' Any exception from the disciplinary builder is discarded, so the caller carries on to the
    ''' next step.
    ''' </summary>
    Private Sub CreateDisciplinary(ByVal yearNow As String, ByVal learnerID As Integer, ByVal luritsNumber As String)
        Try
            CreateLearnerDisciplinaryData(yearNow, learnerID, luritsNumber)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes learnerID as a String, where the sibling wrappers take an Integer; any exception is
    ''' discarded.
    ''' </summary>
    Private Sub CreateLearnerAbsenteeism(ByVal yearNow As String, ByVal learnerID As String, ByVal luritsNumber As String)
        Try
            CreateLearnerAbsenteeismData(yearNow, learnerID, luritsNumber)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Finally block restores ds even when the builder throws, so the caller's dataset survives
    ''' the builder's own queries.
    ''' </summary>
    Private Sub CreateLearnerSubjectTasks(ByVal yearNow As String, ByVal learnerID As Integer, ByVal luritsNumber As String)
        dsPrevious = ds
        Try
            CreateLearnerSubjectTasksData(yearNow, CStr(learnerID), luritsNumber)
        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Takes learnerID first and the year last, unlike the other wrappers; exceptions are
    ''' discarded.
    ''' </summary>
    Private Sub CreateSBAMarks(ByVal learnerID As Integer, ByVal luritsNumber As String, ByVal yearNow As String)
        Try
            CreateLearnerSBAMarks(learnerID, luritsNumber, yearNow)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the person's most recent Mortality record and maps its Incident text to a
    ''' ReasonLeftID code; transaction category 16 also maps Mortality to a CauseOfDeathID.
    ''' LURITSPersonnelID is always written from the caller's row, even when no Mortality record
    ''' exists, and in that case the reason elements are left out.
    ''' </summary>
    Private Sub CreateStaffDeleteOrTransferOut(ByVal transactionCategoryId As String, ByVal personnelID As String, ByVal personnelType As String, ByVal rowIndex As Integer)
        Dim columnValue As Object
        Dim category As String = CStr(IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educators", "Staff"))
        dsPrevious = ds
        Dim linkId As Object = personnelID
        ' The Linkid is put into the SQL unquoted, so personnelID must be numeric text.
        sql = CStr("select Incident,Mortality from Mortality where Linkid = " & linkId & " and Category = '" & category & "' order by Date desc")
        getRows(sql)
        Dim rowNumber As Integer = 0
        ' rowNumber is fixed at 0, so only the newest record, by Date, is used.
        If rowNumber < ds.Tables(0).Rows.Count Then
            columnValue = ds.Tables(0).Rows(rowNumber)("Incident")
            If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                columnValue = ""
            End If
            ' Category 15 writes ReasonLeftID 8 whatever Incident holds.
            If transactionCategoryId = "15" Then
                columnValue = "8"
            Else
                Select Case columnValue.ToString().ToLower()
                    Case "absconded"
                        columnValue = "1"
                    Case "death"
                        columnValue = "2"
                    Case "dismissal"
                        columnValue = "3"
                    Case "resignation"
                        columnValue = "4"
                    Case "retirement"
                        columnValue = "5"
                    Case "seconded"
                        columnValue = "6"
                    Case "transferred"
                        columnValue = "7"
                    Case "end of contract"
                        columnValue = "9"
                    Case "promotion"
                        columnValue = "10"
                    Case "substitute"
                        columnValue = "11"
                    Case Else
                        ' Empty or unlisted incident text becomes 13.
                        columnValue = "13"
                End Select
            End If
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ReasonLeftID", Nothing, Nothing, columnValue)
            If transactionCategoryId = "16" Then
                columnValue = ds.Tables(0).Rows(rowNumber)("Mortality")
                If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                    columnValue = ""
                End If
                Select Case columnValue.ToString().ToLower()
                    Case "illness"
                        columnValue = "1"
                    Case "accident"
                        columnValue = "2"
                    Case "suicide"
                        columnValue = "3"
                    ' Both spellings map to 4. Unlisted or empty causes fall to 5, the same code
                    ' as "unknown".
                    Case "violence and homicide", "violence"
                        columnValue = "4"
                    Case "unknown"
                        columnValue = "5"
                    Case Else
                        columnValue = "5"
                End Select
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CauseOfDeathID", Nothing, Nothing, columnValue)
            End If
        End If
        ' The caller's dataset must be restored before rowIndex is used, because rowIndex refers
        ' to the caller's rows, not to the Mortality result.
        ds = dsPrevious
        columnValue = ds.Tables(0).Rows(rowIndex)("LuritsNumber")
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = "0"
        ElseIf columnValue = 0 Then
            columnValue = "0"
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSPersonnelID", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Unlike the SGB address, the street line is not split: ParentStreetNo is always empty and the
    ''' whole first line goes into ParentStreetName.
    ''' </summary>
    Private Sub CreateParentPhysicalAddress(ByVal learnerParent As ParentDetails)
        Dim columnValue As Object = learnerParent.StreetAddressLineOne
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentStreetNo", Nothing, Nothing, "")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentStreetName", Nothing, Nothing, columnValue)
        columnValue = learnerParent.StreetAddressLineTwo
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentSuburb", Nothing, Nothing, columnValue)
        columnValue = learnerParent.StreetAddressLineThree
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentTownCityID", Nothing, Nothing, columnValue)
        columnValue = learnerParent.StreetCode
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentStreetPostalCode", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Copies the parent's four postal lines straight into the postal elements under
    ''' topLayoutNode3.
    ''' </summary>
    Private Sub CreateParentPostalAddress(ByVal learnerParent As ParentDetails)
        Dim columnValue As Object = learnerParent.PostalAddressOne
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentPostalAddress", Nothing, Nothing, columnValue)
        columnValue = learnerParent.PostalAddressTwo
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentPostalSuburb", Nothing, Nothing, columnValue)
        columnValue = learnerParent.PostalAddressThree
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentPostalTownCityID", Nothing, Nothing, columnValue)
        columnValue = learnerParent.PostalCode
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ParentPostalCode", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Indicator 1 looks for a learner representative. Indicator 2 looks for a CS Educator or
    ''' Principal when personnelType is "E", and for Other Staff when it is "S". The method stops at
    ''' the first match, so each call writes at most one set of SGB elements. Any other indicator or
    ''' type, including the default empty type, writes nothing.
    ''' </summary>
    Private Sub CreateLearnerOrStaffSGBDetails(ByVal linkIdentifier As Integer, ByVal indicator As Integer, Optional ByVal personnelType As String = "")
        Dim memberDetail As SGBMemberDetails
        If SGBMemberDetailList.Count > 0 Then
            For Each memberDetail In SGBMemberDetailList
                If indicator = 1 Then
                    ' LinkID is converted with CDbl before comparison, so a representative's LinkID
                    ' that is not numeric throws here.
                    If String.Equals(memberDetail.TypeOfMember, "Learner Representative", StringComparison.CurrentCultureIgnoreCase) AndAlso CDbl(memberDetail.LinkID) = linkIdentifier Then
                        CreateSGBElements(memberDetail)
                        Return
                    End If
                ElseIf indicator = 2 Then
                    If personnelType.Equals("E", StringComparison.CurrentCultureIgnoreCase) Then
                        ' The same numeric conversion of LinkID applies here, and it is only
                        ' reached when the member type matches.
                        If (String.Equals(memberDetail.TypeOfMember, "CS Educator", StringComparison.CurrentCultureIgnoreCase) Or String.Equals(memberDetail.TypeOfMember, "Principal", StringComparison.CurrentCultureIgnoreCase)) AndAlso CDbl(memberDetail.LinkID) = linkIdentifier Then
                            CreateSGBElements(memberDetail)
                            Return
                        End If
                    ElseIf personnelType.Equals("S", StringComparison.CurrentCultureIgnoreCase) Then
                        If String.Equals(memberDetail.TypeOfMember, "Other Staff", StringComparison.CurrentCultureIgnoreCase) AndAlso CDbl(memberDetail.LinkID) = linkIdentifier Then
                            CreateSGBElements(memberDetail)
                            Return
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills ExtraMuralList only when it is empty, so a load that returned no rows is retried on
    ''' the next call. Exceptions pass to the caller once ds has been restored.
    ''' </summary>
    Private Sub GetExtraMuralInBulk()
        Dim yearNow As String
        Dim index As Integer
        Dim extraMural As New LearnerExtraMurals()
        yearNow = Format(DateTime.Now, "yyyy")
        Dim dataYear As String = String.Empty
        If ExtraMuralList.Count > 0 Then
            Return
        End If
        dsPrevious = ds
        Try
            Dim monthCheck As Integer
            ' If MonthCheck is missing or not an integer, Parse throws to the caller.
            monthCheck = Integer.Parse(ConfigurationManager.AppSettings.Get("MonthCheck"))
            ' The previous year is used only when LoadForPreviousYear is "true" and the current
            ' month is before MonthCheck. For example, with MonthCheck 3, month 2 loads the
            ' previous year's data and month 3 loads the current year's. MonthCheck is parsed even
            ' when the flag is off, so the setting must always be present.
            If String.Equals(ConfigurationManager.AppSettings.Get("LoadForPreviousYear"), "true", StringComparison.CurrentCultureIgnoreCase) And DateTime.Now.Month < monthCheck Then
                dataYear = CStr(DateTime.Now.Year - 1)
            Else
                dataYear = yearNow
            End If
            sql = "Select em.ExName,eml.LearnerID,eml.TermNo,eml.DataYear  from  ExtraMuralsLearners eml inner join ExtraMurals em on eml.ExId=em.ExId  where eml.DataYear = '" & dataYear & "'"
            getRows(sql)
            ' One entry is added per result row, so a learner appears once for each term and
            ' activity.
            For index = 0 To ds.Tables(0).Rows.Count - 1
                extraMural = New LearnerExtraMurals(GetItemValue(index, "ExName"), GetItemValue(index, "LearnerID"), GetItemValue(index, "TermNo"), GetItemValue(index, "DataYear"))
                ExtraMuralList.Add(extraMural)
            Next
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads ANA marks once, through the query from BuildAnaMarksSelectCmd. Exceptions are
    ''' discarded, so a failed load can leave the list partly filled, and because the list is then
    ''' non-empty, later calls will not reload it.
    ''' </summary>
    Private Sub GetANAMarksInBulk()
        Dim yearNow As String
        Dim index As Integer
        Dim anaMark As New LearnerAnaMarks()
        yearNow = Format(DateTime.Now, "yyyy")
        If LearnersANAMarksList.Count > 0 Then
            Return
        End If
        dsPrevious = ds
        Try
            getRows(BuildAnaMarksSelectCmd())
            For index = 0 To ds.Tables(0).Rows.Count - 1
                anaMark = New LearnerAnaMarks() With {
                    .LearnerID = GetItemValue(index, "LearnerID"),
                    .Subject = GetItemValue(index, "LuritsCode"),
                    .AnaMark = GetItemValue(index, "Mark")
                }
                LearnersANAMarksList.Add(anaMark)
            Next
        Catch ex As Exception
        Finally
            ' ds is restored whether the load succeeded or not.
            ds = dsPrevious
        End Try
    End Sub
End Class

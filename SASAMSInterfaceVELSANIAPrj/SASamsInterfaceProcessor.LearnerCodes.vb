' Converts one learner's source values into the code values of an export record and appends them
' as child elements through xmlp.addChildOfChild. Most learner fields go under topLayoutNode1,
' while subject records are built under topLayoutNode0 through topLayoutNode3. Small lookup
' functions take a raw column value and return a string code. The Create and Get subs look the
' learner up in shared in-memory lists or query through getRows, then append their elements, so
' the order of the calls sets the order of the elements. getRows replaces the shared ds, so a
' caller that still needs its own rows has to save them first, as CreateLearnerSubjects does.
Imports System.Data.SqlClient
Imports TaskScheduler
Imports System.Xml.Serialization
Imports System.Data.OleDb

Partial Public Class SASamsInterfaceProcessor


    ''' <summary>
    ''' Returns "0" for a missing value and for grades -1 and 0. For grade 1, a source value of 1
    ''' gives "0" and anything else gives "1". For every other grade, the test value is 2: grade 5
    ''' with value 2 gives "0", and grade 5 with value 1 gives "1". Grades below -1 also fall into
    ''' the last branch.
    ''' </summary>
    Private Function GetAtSchoolLastYearID(ByVal columnValue As Object, ByVal gradeId As Integer) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        Else
            ' The numeric Case labels are compared through late binding, so a column holding the
            ' string "1" matches Case 1 just as the integer 1 does.
            Select Case (gradeId)
                Case -1, 0
                    columnValue = "0"
                Case 1

                    Select Case (columnValue)

                        Case 1
                            columnValue = "0"
                        Case Else
                            columnValue = "1"
                    End Select

                Case Else
                    Select Case (columnValue)

                        Case 2
                            columnValue = "0"
                        Case Else
                            columnValue = "1"
                    End Select

            End Select
        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Matches the full province name exactly as written here. Any name not listed, a missing value
    ''' included, gives an empty string, and "National" gives "99".
    ''' </summary>
    Private Function GetProvinceId(ByVal columnValue As Object) As Object
        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = ""
        Else
            Select Case (columnValue)
                Case "Western Cape"
                    columnValue = "1"
                Case "Eastern Cape"
                    columnValue = "2"
                Case "Northern Cape"
                    columnValue = "3"
                Case "Free State"
                    columnValue = "4"
                Case "KwaZulu Natal"
                    columnValue = "5"
                Case "North West"
                    columnValue = "6"
                Case "Gauteng"
                    columnValue = "7"
                Case "Mpumalanga"
                    columnValue = "8"
                Case "Limpopo"
                    columnValue = "9"
                Case "National"
                    columnValue = "99"
                Case Else
                    columnValue = ""
            End Select

        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Inverts a 0/1 flag: 0 gives "1", and 1 or any other value gives "0". A missing value is
    ''' first set to "0" and still goes through the Select, so Nothing or DBNull ends up as "1", not
    ''' "0".
    ''' </summary>
    Private Function GetFirstProvinceIndicator(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        End If
        Select Case (columnValue)
            Case 0
                columnValue = "1"
            Case 1
                columnValue = "0"
            Case Else
                columnValue = "0"

        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' Only grade 1 can yield a code, and the scale is reversed: 1 gives "3", 2 gives "2" and 3
    ''' gives "1". Every other grade, an unknown value or a missing value gives an empty string.
    ''' </summary>
    Private Function GetPrePrimaryProgrammeID(ByVal columnValue As Object, ByVal gradeId As Integer) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = ""
        Else
            Select Case (gradeId)
                Case -1, 0
                    columnValue = ""
                Case 1
                    Select Case (columnValue)
                        Case 1
                            columnValue = "3"
                        Case 2
                            columnValue = "2"
                        Case 3
                            columnValue = "1"
                        Case Else
                            columnValue = ""

                    End Select
                Case Else
                    columnValue = ""
            End Select
        End If
        Return columnValue
    End Function

    ''' <summary>
    ''' Only a source value of 1 gives "1". A value of 0, a missing value (set to "3" first, which
    ''' then lands in Case Else) and any other value all give "3".
    ''' </summary>
    Private Function CreateBoarderID(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "3"
        End If
        Select Case (columnValue)
            Case 0
                columnValue = "3"
            Case 1
                columnValue = "1"
            Case Else
                columnValue = "3"

        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' A plain 0/1 pass-through in which 1 gives "1" and everything else, missing values included,
    ''' gives "0".
    ''' </summary>
    Private Function CreateSocialGrantID(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        End If
        Select Case (columnValue)
            Case 0
                columnValue = "0"
            Case 1
                columnValue = "1"
            Case Else
                columnValue = "0"

        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' Same mapping as CreateSocialGrantID; the source value 2 is named only to send it to "0"
    ''' explicitly.
    ''' </summary>
    Private Function CreateSocialGrantReceiveID(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        End If
        Select Case (columnValue)
            Case 0
                columnValue = "0"
            Case 1
                columnValue = "1"
            Case 2
                columnValue = "0"
            Case Else
                columnValue = "0"

        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' Same mapping again: only 1 gives "1", and 0, 2, missing or any other value gives "0".
    ''' </summary>
    Private Function CreateNutritionProgrammeID(ByVal columnValue As Object) As Object

        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = "0"
        End If
        Select Case (columnValue)
            Case 0
                columnValue = "0"
            Case 1
                columnValue = "1"
            Case 2
                columnValue = "0"
            Case Else
                columnValue = "0"

        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' Writes the primary barrier from the row's LSENDisabilities column, or "22" when that column
    ''' is blank. It then fills up to four secondary barrier slots from this learner's entries in
    ''' LearnerBarriersList, taken in list order.
    ''' </summary>
    Private Sub CreateBarriersToLearningID(ByVal learnerID As String, ByVal rowIndex As Integer)
        Dim insertedDefaultID As Boolean = False
        Dim i As Integer = 1
        Dim disabilities As String = String.Empty
        Dim firstInserted As Boolean = False
        Dim secondInserted As Boolean = False
        Dim thirdInserted As Boolean = False
        Dim fourthInserted As Boolean = False
        Dim value As Object
        disabilities = GetItemValue(rowIndex, "LSENDisabilities")
        If Not String.IsNullOrWhiteSpace(disabilities) Then
            value = GetLearnerBarrier(disabilities)
        Else
            value = "22"
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BarriersToLearningID", Nothing, Nothing, value)
        ' The Where is deferred, so the list is enumerated once by ToList.Count and again by the
        ' For Each.
        Dim query = LearnerBarriersList.Where(Function(b) b.LearnerID = learnerID)
        Dim barrierID As LearnerBarriersToLearning
        If query.ToList.Count > 0 Then
            For Each barrierID In query
                If (barrierID.LearnerID = learnerID) Then
                    insertedDefaultID = True
                    ' The counter i picks the slot number, so the first four matching entries fill
                    ' slots 1 to 4. A fifth or later entry still bumps i but matches no branch and
                    ' is dropped.
                    If i = 1 Then
                        firstInserted = True
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning1ID", Nothing, Nothing, GetLearnerBarrier(barrierID.DisabilityID))
                    ElseIf i = 2 Then
                        secondInserted = True
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning2ID", Nothing, Nothing, GetLearnerBarrier(barrierID.DisabilityID))
                    ElseIf i = 3 Then
                        thirdInserted = True
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning3ID", Nothing, Nothing, GetLearnerBarrier(barrierID.DisabilityID))
                    ElseIf i = 4 Then
                        fourthInserted = True
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning4ID", Nothing, Nothing, GetLearnerBarrier(barrierID.DisabilityID))
                    End If
                    i = i + 1
                End If
            Next
        Else
            ' With no entries in the list, the secondary slots are left to DefaultLearnerBarriers
            ' and the method returns at once, so the padding below does not run.
            insertedDefaultID = False
            value = "22"
            DefaultLearnerBarriers(value)
            Exit Sub
        End If

        ' Each slot that no list entry filled gets the "22" default. With two entries, slots 3 and
        ' 4 are written here, after slots 1 and 2.
        value = "22"
        If Not firstInserted Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning1ID", Nothing, Nothing, value)
        End If
        If Not secondInserted Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning2ID", Nothing, Nothing, value)
        End If
        If Not thirdInserted Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning3ID", Nothing, Nothing, value)
        End If

        If Not fourthInserted Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SecondaryBarriersToLearning4ID", Nothing, Nothing, value)
        End If

    End Sub


    ''' <summary>
    ''' Maps the source language number to the export code; the mapping is not the identity, so 4
    ''' gives "5", 8 gives "4" and 11 gives "6". Unlisted values, 13 and Nothing (which compares as
    ''' 0) all give "13".
    ''' </summary>
    Private Function CreateLanguageID(ByVal columnValue As Object) As Object
        Select Case (columnValue)
            Case 1
                columnValue = "1"
            Case 2
                columnValue = "2"
            Case 3
                columnValue = "3"
            Case 4
                columnValue = "5"
            Case 5
                columnValue = "9"
            Case 6
                columnValue = "10"
            Case 7
                columnValue = "11"
            Case 8
                columnValue = "4"
            Case 9
                columnValue = "8"
            Case 10
                columnValue = "7"
            Case 11
                columnValue = "6"
            Case 12
                columnValue = "12"
            Case 13
                columnValue = "13"
            Case Else
                columnValue = "13"

        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' Only delegates to FormatDates, so the registration date takes that function's format.
    ''' </summary>
    Private Function GetDateRegisteredAtSchool(ByVal columnValue As Object) As Object
        Dim result As Object
        result = FormatDates(columnValue)
        Return result
    End Function

    ''' <summary>
    ''' Splits on whitespace and keeps the first token, which drops a trailing time part, then
    ''' removes "/" and "-". "2010/03/15 00:00:00" becomes "20100315", while a day-first
    ''' "15-03-2010" becomes "15032010", so the order of the fields comes from the source text. A
    ''' missing value gives an empty string.
    ''' </summary>
    Private Function FormatDates(ByVal columnValue As Object) As Object
        Dim valueString As String()
        If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
            columnValue = ""
        Else
            valueString = columnValue.ToString.Split()
            columnValue = valueString(0).Replace("/", "")
            columnValue = columnValue.Replace("-", "")
        End If
        Return columnValue
    End Function


    ''' <summary>
    ''' Shifts the grade number up by two, so -1 gives "1", 0 gives "2" and 12 gives "14". Values
    ''' outside -1..12 give an empty string. CreateReasonLeft passes a string, which the numeric
    ''' Case labels still match, so "9" gives "11".
    ''' </summary>
    Private Function GetGradeID(ByVal columnValue As Object) As Object
        Select Case (columnValue)
            Case -1
                columnValue = "1"
            Case 0
                columnValue = "2"
            Case 1
                columnValue = "3"
            Case 2
                columnValue = "4"
            Case 3
                columnValue = "5"
            Case 4
                columnValue = "6"
            Case 5
                columnValue = "7"
            Case 6
                columnValue = "8"
            Case 7
                columnValue = "9"
            Case 8
                columnValue = "10"
            Case 9
                columnValue = "11"
            Case 10
                columnValue = "12"
            Case 11
                columnValue = "13"
            Case 12
                columnValue = "14"
            Case Else
                columnValue = ""
        End Select
        Return columnValue
    End Function

    ''' <summary>
    ''' Copies the row's Type and ClassName columns into the record unchanged, with no null
    ''' substitution.
    ''' </summary>
    Private Sub GetClassDetails(ByVal rowIndex As Integer)
        Dim columnValue As Object
        columnValue = GetItemValue(rowIndex, "Type")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ClassFundingType", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "ClassName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Class", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Fills the two ByRef dates from the first MortalityList entry whose IndividualID matches. If
    ''' no entry matches, the caller's variables keep whatever they held before the call.
    ''' </summary>
    Private Sub GetPregnancyDetails(ByVal accessionNo As String, ByRef dateFrom As String, ByRef dateTo As String)
        For Each mor As Mortality In MortalityList
            If (mor.IndividualID = accessionNo) Then
                dateFrom = mor.PregnancyLeaveFrom
                dateTo = mor.PregnancyLeaveTo
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' When the ExtraMural table exists, sets the ByRef flag to -1 (the numeric form of True),
    ''' queries that table for the learner and writes its Other column. If the table is absent or
    ''' has no row for the learner, an empty OtherActivities element is written and otherActivities
    ''' is left unchanged.
    ''' </summary>
    Private Sub CreateExtraMuralActivities(ByVal learnerID As Integer, ByRef oldSamsTableExists As Integer, ByRef otherActivities As String)
        Dim columnValue As Object
        If ExtraMuralTableExists() Then
            oldSamsTableExists = -1
            sql = "select * from ExtraMural where Learnerid = " & learnerID
            ' getRows replaces the shared ds, and it is not restored here, so the ExtraMural rows
            ' stay in ds once this method returns.
            getRows(sql)

            ' With i fixed at 0, this test only checks that at least one row came back; only the
            ' first row's Other value is used.
            Dim i As Integer = 0
            If (i < ds.Tables(0).Rows.Count) Then
                columnValue = GetItemValue(i, "Other")
                otherActivities = columnValue
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherActivities", Nothing, Nothing, columnValue)
            Else
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherActivities", Nothing, Nothing, "")
            End If
        Else
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherActivities", Nothing, Nothing, "")
        End If

    End Sub

    ''' <summary>
    ''' DatePromoted is not read from the data: it is always the previous calendar year followed by
    ''' "1206", meaning 6 December of last year in yyyyMMdd form.
    ''' </summary>
    Private Sub CreateDatePromoted(ByVal learnerID As Integer)
        Dim columnValue As Object
        Dim yearNow As Integer = Integer.Parse(Format(DateTime.Now, "yyyy"))
        columnValue = (yearNow - 1).ToString() & "1206"
        Dim reasonForPromotion As String = String.Empty
        Dim progression As String = String.Empty
        Dim promotionDecisionID As String = String.Empty

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DatePromoted", Nothing, Nothing, columnValue)
        columnValue = String.Empty
        If LearnerProgressionList.Count > 0 Then

            ' Only the first progression entry for the learner is used. "NP" and "R" give decision
            ' "2", and "P" gives "1", ignoring case. Any other progression leaves the decision
            ' empty, but the entry's reason is still taken.
            For Each item As LearnerProgression In LearnerProgressionList
                If item.LearnerID = learnerID Then
                    If String.Equals(item.Progression, "NP", StringComparison.CurrentCultureIgnoreCase) Or String.Equals(item.Progression, "R", StringComparison.CurrentCultureIgnoreCase) Then
                        columnValue = "2"
                    End If
                    If String.Equals(item.Progression, "P", StringComparison.CurrentCultureIgnoreCase) Then
                        columnValue = "1"
                    End If
                    reasonForPromotion = item.ProgressionReason
                    Exit For
                End If

            Next

            If (columnValue = String.Empty) Then
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PromotionDecisionID", Nothing, Nothing, "")
            Else
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PromotionDecisionID", Nothing, Nothing, columnValue)
            End If
        Else
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PromotionDecisionID", Nothing, Nothing, "")
        End If

        ' PromotionReason is always written, as an empty string when the learner has no
        ' progression entry.
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PromotionReason", Nothing, Nothing, reasonForPromotion)

    End Sub

    ''' <summary>
    ''' Writes one LearnerSubject record of type 4 for each LearnerSubjects row of the learner. Each
    ''' record resolves the subject's LuritsCode through a second query on Subjects.
    ''' </summary>
    Private Sub CreateLearnerSubjects(ByVal learnerID As Integer, ByVal luritsNumber As String, ByVal yearNow As String)
        Dim columnValue As Object
        sql = "select * from LearnerSubjects where LearnerId = " & learnerID
        getRows(sql)
        ' A VB For loop reads its upper bound once at the start, so the count here stays that of
        ' the LearnerSubjects rows even though ds is swapped inside the loop.
        For i As Integer = 0 To (ds.Tables(0).Rows.Count - 1)
            topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerSubject", Nothing, Nothing, Nothing)
            ' topLayoutNode3 is moved onto the new Record element, so the fields added next become
            ' children of Record, not of LearnerSubject.
            topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)

            Dim subjectID As String
            subjectID = ds.Tables(0).Rows(i)("SubjectId")
            ' The LearnerSubjects result is saved before the Subjects query replaces ds, and it is
            ' put back at the end of each pass so that Rows(i) on the next pass reads the right
            ' table. Without the restore, the next SubjectId would be read from the Subjects
            ' result.
            dsPreviousPrevious = ds
            sql = "select * from Subjects where Id = " & subjectID
            getRows(sql)
            Dim j As Integer = 0
            ' Only the first Subjects row is used. A missing subject, or a null LuritsCode, still
            ' produces a Subject element, with an empty value.
            If (j < ds.Tables(0).Rows.Count) Then
                columnValue = ds.Tables(0).Rows(j)("LuritsCode")
                If (columnValue Is Nothing Or columnValue Is DBNull.Value) Then
                    columnValue = ""
                End If
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Subject", Nothing, Nothing, columnValue)
            Else
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Subject", Nothing, Nothing, "")
            End If
            ds = dsPreviousPrevious
        Next
    End Sub

    ''' <summary>
    ''' Builds the same type 4 subject records as CreateLearnerSubjects, but from the in-memory
    ''' LearnerSubjectList instead of queries. LuritsCode is written as stored, with no substitution
    ''' for a missing value.
    ''' </summary>
    Private Sub CreateSubjectIdUsingLuritsCode(ByVal yearNow As String, ByVal learnerID As String, ByVal learnerNumber As String)
        For Each subject As LearnerSubjects In LearnerSubjectList
            If (subject.LearnerID = learnerID) Then
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerSubject", Nothing, Nothing, Nothing)
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, learnerNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Subject", Nothing, Nothing, subject.LuritsCode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the first LearnerMovementList entry for the accession number.
    ''' </summary>
    Private Sub CreateReasonLeft(ByVal accessionNo As String)
        Dim reasonLeft As Object = String.Empty
        Dim dateLeft As String = String.Empty
        Dim gradeLeft As String = String.Empty
        For Each movement As LearnerMovement In LearnerMovementList
            If (movement.LearnerAccessionNo = accessionNo) Then
                reasonLeft = movement.ReasonLeft
                dateLeft = movement.LearnerDateLeft
                gradeLeft = movement.GradeLeft
                Exit For
            End If
        Next

        ' A missing entry or a reason that is Nothing counts as empty here, since VB compares
        ' Nothing equal to an empty string. In that case only an empty ReasonLeftID is written,
        ' and the DateLearnerLeft and GradeLeftID elements are not emitted at all.
        If (reasonLeft = String.Empty) Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ReasonLeftID", Nothing, Nothing, "")
        Else
            ' The match ignores case, so "Transfer to another school" gives "5". Codes 11 and 12
            ' are never produced. An unlisted reason gives an empty code, but the date and the
            ' grade are still written after it.
            Select Case reasonLeft.ToString.ToLower
                Case "death"
                    reasonLeft = "1"
                Case "expulsion"
                    reasonLeft = "2"
                Case "graduated"
                    reasonLeft = "3"
                Case "long term illness"
                    reasonLeft = "4"
                Case "transfer to another school"
                    reasonLeft = "5"
                Case "compulsory education no longer applies"
                    reasonLeft = "6"
                Case "absconded"
                    reasonLeft = "7"
                Case "dropped out"
                    reasonLeft = "8"
                Case "transferred to fet college"
                    reasonLeft = "9"
                Case "exit to independent school"
                    reasonLeft = "10"
                Case "pregnancy"
                    reasonLeft = "13"
                Case "emigration"
                    reasonLeft = "14"
                Case Else
                    reasonLeft = ""
            End Select

            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ReasonLeftID", Nothing, Nothing, reasonLeft)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DateLearnerLeft", Nothing, Nothing, dateLeft)
            ' The grade left goes through GetGradeID, so a source grade of 9 becomes "11".
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GradeLeftID", Nothing, Nothing, GetGradeID(gradeLeft))
        End If
    End Sub

    ''' <summary>
    ''' Takes the MortalityType of the first MortalityList entry for the accession number and maps
    ''' it, ignoring case, to a cause code. "violence" and "violence and homicide" both give "4". An
    ''' unlisted type, or no entry at all, gives an empty CauseOfDeathID.
    ''' </summary>
    Private Sub CreateMortalityID(ByVal accessionNo As String)
        Dim typeMortality As Object = String.Empty

        For Each mad As Mortality In MortalityList
            If (mad.IndividualID = accessionNo) Then
                typeMortality = mad.MortalityType
                Exit For
            End If
        Next

        If (typeMortality = String.Empty) Then
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CauseOfDeathID", Nothing, Nothing, "")
        Else
            Select Case typeMortality.ToString.ToLower
                Case "illness"
                    typeMortality = "1"
                Case "accident"
                    typeMortality = "2"
                Case "suicide"
                    typeMortality = "3"
                Case "violence and homicide", "violence"
                    typeMortality = "4"
                Case "unknown"
                    typeMortality = "5"
                Case Else
                    typeMortality = ""
            End Select
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CauseOfDeathID", Nothing, Nothing, typeMortality)
        End If
    End Sub

End Class

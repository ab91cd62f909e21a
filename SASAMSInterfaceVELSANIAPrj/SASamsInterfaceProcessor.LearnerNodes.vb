' Builds the learner sections of an XML export file from a school database read through OleDb, and
' writes a sent status back to the Learner_Info table. Every method appends elements through the
' shared xmlp builder to node fields such as rootNode, topLayoutNode0, topLayoutNode1 and
' headerNode, so the order of calls fixes the order of elements and each writer lands under
' whatever node an earlier step left in those fields. Row-based methods take a rowIndex into
' ds.Tables(0) and expect ds to hold the learner rows. Queries go through getRowsWithParameters,
' which replaces the shared ds and da, so any method that runs a nested query saves ds in a
' dsPrevious… field and puts it back afterwards. Coded values are converted by helper functions
' before they are written.
Imports System.Data.OleDb

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Scans the whole SBAMarksList and, for each entry whose LearnerID matches, appends a new
    ''' LearnerSBAMarks element holding one type 4 Record under the current topLayoutNode0. A
    ''' learner with three matching entries therefore gets three sibling LearnerSBAMarks elements,
    ''' and topLayoutNode0 must already point at that learner's element. Values are written exactly
    ''' as stored in the list, with no null handling here.
    ''' </summary>
    Private Sub CreateLearnerSBAMarks(ByVal learnerID As Integer, ByVal luritsNumber As String, ByVal yearNow As String)

        For Each learnerSBAMark As LearnerSBAMarks In Me.SBAMarksList

            If learnerSBAMark.LearnerID = learnerID Then

                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerSBAMarks", Nothing, Nothing, Nothing)

                ' topLayoutNode3 is reassigned to the Record node, so the fields below become
                ' children of Record rather than of LearnerSBAMarks.
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "4", Nothing)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SubjectID", Nothing, Nothing, learnerSBAMark.SubjectCode)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Term", Nothing, Nothing, learnerSBAMark.CycleNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "CassMark", Nothing, Nothing, learnerSBAMark.CASS)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ExamMark", Nothing, Nothing, learnerSBAMark.ExamMark)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "FinalMark", Nothing, Nothing, learnerSBAMark.Mark)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SubjectSymbol", Nothing, Nothing, learnerSBAMark.Symbol)

            End If

        Next
    End Sub


    ''' <summary>
    ''' Emits one LearnerInformation element with a type 2 Record for each ReportMarks row of this
    ''' learner, cycle and year, and returns how many it emitted. With three matching mark rows, the
    ''' loop runs three times and the result is 3. When no cycle or no marks are found, nothing is
    ''' written and the result is 0.
    ''' </summary>
    Private Function CreateSubjectsAndMarks(ByVal learnerID As Integer, ByVal luritsNumber As String, ByVal yearNow As String) As Integer

        Dim reportCycleNumber As String
        Dim reportCycleIndex As Integer = 0
        Dim reportCycleMarkCounter As Integer = 0
        Dim subjectId As String
        Dim columnValue As Object
        Dim counter As Integer


        'Learner can have many term marks.
        sql = "select * from ReportCycles"

        ' Every report cycle is loaded, but this is an If rather than a loop, so only the row at
        ' reportCycleIndex (0) is ever used.
        getRows(sql)

        If reportCycleIndex < ds.Tables(0).Rows.Count Then

            columnValue = ds.Tables(0).Rows(reportCycleIndex).Item("CycleNo")
            ' A missing cycle number becomes an empty string, and that empty string is then used
            ' as the ReportId filter below.
            If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                columnValue = ""
            End If

            reportCycleNumber = columnValue

            ' The ReportCycles result is kept because the next query replaces ds. It is put back
            ' only inside this If block, so when there are no cycles, ds is left as getRows set
            ' it.
            dsPreviousPrevious = ds

            sql = "select * from ReportMarks where LearnerID = ? and ReportId = ? and Datayear = ?"

            ' OleDb binds ? placeholders by position, so the values must stay in LearnerID,
            ' ReportId, Datayear order.
            getRowsWithParameters(sql, learnerID, reportCycleNumber, yearNow)

            Do While reportCycleMarkCounter < ds.Tables(0).Rows.Count

                ' Each new element goes directly under rootNode, and topLayoutNode0 and
                ' topLayoutNode1 are left pointing at the last element created.
                topLayoutNode0 = xmlp.addChildOfChild(rootNode, "LearnerInformation", Nothing, Nothing, Nothing)

                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2", Nothing)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerNumber", Nothing, Nothing, luritsNumber)
                ' Year is written as an empty string here, not from yearNow.
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Year", Nothing, Nothing, "")

                subjectId = ds.Tables(0).Rows(reportCycleMarkCounter).Item("SubjectId")

                ' The Subjects lookup overwrites ds, so the ReportMarks result is saved first and
                ' restored right after the SubjectID node is written.
                dsPreviousPreviousPrevious = ds

                sql = "select * from Subjects where Id = ?"

                getRowsWithParameters(sql, subjectId)

                Dim schoolSubjectCodeIndex As Integer = 0

                ' When no subject row matches, an empty SubjectID is written rather than raising
                ' an error.
                If schoolSubjectCodeIndex < ds.Tables(0).Rows.Count Then

                    columnValue = ds.Tables(0).Rows(schoolSubjectCodeIndex).Item("LuritsCode")
                    If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                        columnValue = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SubjectID", Nothing, Nothing, columnValue)

                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SubjectID", Nothing, Nothing, "")
                End If

                ' Without this restore, the Cass, ExamMark, Mark and Symbol reads below would
                ' index into the Subjects table instead of the mark row.
                ds = dsPreviousPreviousPrevious

                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Term", Nothing, Nothing, reportCycleNumber)

                ' Each mark column turns Nothing or DBNull into an empty string, so a missing mark
                ' still produces an empty element.
                columnValue = ds.Tables(0).Rows(reportCycleMarkCounter).Item("Cass")
                If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CassMark", Nothing, Nothing, columnValue)
                columnValue = ds.Tables(0).Rows(reportCycleMarkCounter).Item("ExamMark")
                If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamMark", Nothing, Nothing, columnValue)
                columnValue = ds.Tables(0).Rows(reportCycleMarkCounter).Item("Mark")
                If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "FinalMark", Nothing, Nothing, columnValue)
                columnValue = ds.Tables(0).Rows(reportCycleMarkCounter).Item("Symbol")
                If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SubjectSymbol", Nothing, Nothing, columnValue)

                reportCycleMarkCounter = reportCycleMarkCounter + 1
                ' counter is never assigned before this point, so it starts from the Integer
                ' default of 0 and ends equal to the number of records emitted.
                counter = counter + 1
            Loop

            'put the original search outcome back in place
            ds = dsPreviousPrevious
        End If

        Return counter

    End Function

    ''' <summary>
    ''' Runs a query with positional parameters and leaves its result in the shared da and ds
    ''' fields. Whatever ds held before is discarded, which is why callers that still need it save
    ''' it first.
    ''' </summary>
    Private Sub getRowsWithParameters(ByVal commandText As String, ByVal ParamArray values() As Object)

        Dim command As New OleDbCommand(commandText, dbConnection)
        For Each value As Object In values
            ' OleDb ignores parameter names here, so the order of values must match the order of ?
            ' marks in commandText.
            command.Parameters.AddWithValue("?", value)
        Next
        da = New OleDbDataAdapter(command)
        ds = New DataSet()
        ' Fill opens the connection if it is closed and closes it again afterwards.
        da.Fill(ds)

    End Sub

    ''' <summary>
    ''' Stamps the learner row at rowIndex with the file name, status flag 3, the given date and a
    ''' fixed updater, then writes those values to Learner_Info. This needs ds and da to be the pair
    ''' that loaded the learner rows, because da.Update sends the changed rows of ds.
    ''' </summary>
    Private Sub UpdateLearnerControlFields(ByVal rowIndex As Integer, ByVal dateNow As Date)

        'add new fields
        ds.Tables(0).Rows(rowIndex).Item("TSSentFileName") = fileName
        ' Editing these items marks the row as Modified, which is what makes da.Update send it.
        ds.Tables(0).Rows(rowIndex).Item("TSStatusFlag") = "3"
        ds.Tables(0).Rows(rowIndex).Item("TSDateLastUpdate") = dateNow
        ds.Tables(0).Rows(rowIndex).Item("TSLastUpdatedBy") = "Learner Maintenance"

        'update the database
        da.UpdateCommand = New OleDbCommand("update Learner_Info set TSSentFileName = @fileName, TSStatusFlag = @TSStatusFlag, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy where ID = @ID")
        ' The ID is read from the same row, so the WHERE clause targets only that learner.
        Dim tempId As Object = ds.Tables(0).Rows(rowIndex).Item("ID")
        da.UpdateCommand.Connection = dbConnection
        ' The parameters are bound by position, not by their @ names, so they must be added in
        ' SET-clause order followed by the ID. They carry fixed values rather than column
        ' mappings.
        da.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
        ' The string "3" is passed to an Integer parameter and is converted when the command runs.
        da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = "3"
        da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = dateNow
        da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Learner Maintenance"
        da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = tempId
        Try
            ' A failed update is passed to the caller; the parameters are still cleared and the
            ' command disposed in Finally.
            da.Update(ds)
        Finally
            ' The parameters are cleared and the command disposed even when the update fails. Each
            ' call builds a fresh UpdateCommand.
            da.UpdateCommand.Parameters.Clear()
            da.UpdateCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the file's type 1 header record under headerNode and a type 9 trailer record under
    ''' rootNode. The trailer's record count is taken from runAgainCounter.
    ''' </summary>
    Private Sub CreateAdditionalTrailerRecords(ByVal transactionCategoryId As String, ByVal rowIndexPerformance As Integer, ByVal runAgainCounter As Integer)

        ' Today's date is formatted as a four-digit year, two-digit month and two-digit day joined
        ' by hyphens.
        Dim dateNow As String = Format(Date.Now, "yyyy-MM-dd")
        Dim recordCount As String

        topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1", Nothing)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", Nothing, Nothing, fileName)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", Nothing, Nothing, provinceId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", Nothing, Nothing, emisNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", Nothing, Nothing, schoolStatusId)
        ' Category "5" is written out as "7", and any other category is written unchanged. The
        ' unmapped value is still the one passed to getSequenceNumber.
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", Nothing, Nothing, IIf(transactionCategoryId = "5", "7", transactionCategoryId))

        ' getSequenceNumber must run before the next line, which reads the sequenceNumber field.
        getSequenceNumber(transactionCategoryId)

        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", Nothing, Nothing, sequenceNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", Nothing, Nothing, dateNow)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", Nothing, Nothing, "SASAMSInterfaceProcessor")

        ' A new Trailer element is added under rootNode on every call.
        trailerNode = xmlp.addChildOfChild(rootNode, "Trailer", Nothing, Nothing, Nothing)
        topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9", Nothing)

        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", Nothing, Nothing, fileName)

        recordCount = runAgainCounter.ToString()

        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", Nothing, Nothing, recordCount)

    End Sub

    Private Sub CreatePersonalInformationNodes(ByVal rowIndex As Integer)

        Dim columnValue As Object

        columnValue = GetItemValue(rowIndex, "SName")

        ' Every name check, including the surname check, receives the learner's first name as its
        ' last argument.
        columnValue = CheckNameOrSurname(columnValue, "learner", "Surname", GetItemValue(rowIndex, "FName"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerSurname", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerPreviousSurname", Nothing, Nothing, GetItemValue(rowIndex, "PrevSName"))

        columnValue = GetItemValue(rowIndex, "FName")
        columnValue = CheckNameOrSurname(columnValue, "learner", "first name", GetItemValue(rowIndex, "FName"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerName1", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "SecondName")
        columnValue = CheckNameOrSurname(columnValue, "learner", "second name", GetItemValue(rowIndex, "FName"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerName2", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "ThirdName")
        columnValue = CheckNameOrSurname(columnValue, "learner", "third name", GetItemValue(rowIndex, "FName"))
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerName3", Nothing, Nothing, columnValue)

        ' Citizenship, NameDiacritics, BirthDate, Race and Gender are read straight from the row
        ' rather than through GetItemValue. Their converters therefore receive DBNull unchanged.
        columnValue = ds.Tables(0).Rows(rowIndex).Item("Citizenship")
        columnValue = GetImmigrantID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ImmigrantID", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "IDNo")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NationalIDNo", Nothing, Nothing, columnValue)
        ' Encryption is applied after the NationalIDNo element exists, so this call has to stay
        ' after the node is added.
        xmlp.encryptXML("NationalIDNo", "lurits")
        columnValue = GetItemValue(rowIndex, "ReasonForNoIDNo")

        ' A blank reason is filled in from the ID number. If IDNo is present the reason becomes
        ' "0", and if both are blank it becomes "3". A reason that is already filled in is kept as
        ' it is.
        If String.IsNullOrWhiteSpace(columnValue.ToString()) = True Then

            If String.IsNullOrWhiteSpace(GetItemValue(rowIndex, "IDNo")) = False Then
                columnValue = "0"
            Else
                columnValue = "3"
            End If

        End If

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ReasonForNoIDNo", Nothing, Nothing, columnValue)

        columnValue = ds.Tables(0).Rows(rowIndex).Item("NameDiacritics")
        columnValue = GetNameDiacriticsID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NameDiacriticsID", Nothing, Nothing, columnValue)
        columnValue = ds.Tables(0).Rows(rowIndex).Item("BirthDate")
        columnValue = GetValidDate(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BirthDate", Nothing, Nothing, columnValue)
        columnValue = ds.Tables(0).Rows(rowIndex).Item("Race")
        columnValue = GetPopulationGroupID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PopulationGroupID", Nothing, Nothing, columnValue)
        columnValue = ds.Tables(0).Rows(rowIndex).Item("Gender")
        columnValue = GetGenderId(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GenderID", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Writes three language pairs. Each language column is converted by CreateLanguageID, and its
    ''' matching Other… free-text column is written without conversion.
    ''' </summary>
    Private Sub CreateLanguages(ByVal rowIndex As Integer)

        Dim columnValue As Object

        columnValue = GetItemValue(rowIndex, "HomeLanguage")
        columnValue = CreateLanguageID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HomeLanguageID", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "OtherHomeLanguage")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherHomeLanguage", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "InstructionLanguage")
        columnValue = CreateLanguageID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LanguageTeachingLearningID", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "OtherTeachingLanguage")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherTeachingLanguage", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "PreferredLanguage")
        columnValue = CreateLanguageID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PreferredLanguageID", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "OtherPreferredLanguage")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherPreferredLanguage", Nothing, Nothing, columnValue)

    End Sub

    ''' <summary>
    ''' Writes the same caller-supplied value into all four language elements, so the caller decides
    ''' whether that value is zero, empty or 999.
    ''' </summary>
    Private Sub DefaultOtherLanguageNodesToZeroValue(ByVal columnValue As Object)

        'These 4 fields are not picked from the database by fetching a certain ID.
        'Instead they are set here as either zero, empty, or 999
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrimaryLanguage1ID", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrimaryLanguage2ID", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AdditionalLanguage1", Nothing, Nothing, columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AdditionalLanguage2", Nothing, Nothing, columnValue)

    End Sub

    ''' <summary>
    ''' Appends previous enrolment, residence, province, pre-primary, boarding, grant, transport and
    ''' nutrition elements in that fixed order. The social-grant pair is emitted only when the
    ''' transaction category is not "4".
    ''' </summary>
    Private Sub CreateOtherLearnerInfoNodes(ByVal rowIndex As Integer, ByVal gradeId As Integer, ByVal yearNow As String, ByVal luritsNumber As String, ByVal transactionCategoryId As String)


        Dim columnValue As Object

        'LEARNER PREVIOUS ENROLMENT
        CreateLearnerPreviousEnrolment(rowIndex)

        columnValue = GetItemValue(rowIndex, "CountryResidence")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherCountryID", Nothing, Nothing, columnValue)

        columnValue = ds.Tables(0).Rows(rowIndex).Item("FirstProvince")
        columnValue = GetFirstProvinceIndicator(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "FirstProvinceID", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "PreviousPlacementofSchool")
        ' The pre-primary code depends on both the stored placement and the learner's gradeId.
        columnValue = GetPrePrimaryProgrammeID(columnValue, gradeId)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrePrimaryProgrammeID", Nothing, Nothing, columnValue)

        columnValue = ds.Tables(0).Rows(rowIndex).Item("Boarder")
        columnValue = CreateBoarderID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoarderID", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "BoarderNumber")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoarderNumber", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "BoarderHostel")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoarderHostel", Nothing, Nothing, columnValue)

        'if the transaction is an update (4) then don't do anything with the SG.
        'if the transaction is not an update (4) then populate the SG info
        If (transactionCategoryId <> "4") Then

            columnValue = ds.Tables(0).Rows(rowIndex).Item("SGRegister")
            columnValue = CreateSocialGrantID(columnValue)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SocialGrantRegisterID", Nothing, Nothing, columnValue)
            columnValue = ds.Tables(0).Rows(rowIndex).Item("SGReceive")
            columnValue = CreateSocialGrantReceiveID(columnValue)
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SocialGrantReceiveID", Nothing, Nothing, columnValue)

        End If

        'LEARNER GRANTS - even though this method is called here, the method should be called before the social grant information is retreived
        CreateLearnerGrants(rowIndex, yearNow, luritsNumber)

        columnValue = GetItemValue(rowIndex, "Transport")
        ' A blank transport value is written as "0".
        If (String.IsNullOrWhiteSpace(columnValue)) Then
            columnValue = "0"
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ModeOfTransportID", Nothing, Nothing, columnValue)

        columnValue = ds.Tables(0).Rows(rowIndex).Item("PSNP")
        columnValue = CreateNutritionProgrammeID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NutritionProgrammeID", Nothing, Nothing, columnValue)

    End Sub

    ''' <summary>
    ''' Converts the Grade column with GetGradeID and writes it as GradeID.
    ''' </summary>
    Private Sub CreateGradeID(ByVal rowIndex As Integer)

        Dim columnValue As Object

        columnValue = GetItemValue(rowIndex, "Grade")
        columnValue = GetGradeID(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GradeID", Nothing, Nothing, columnValue)
    End Sub

    Private Sub CreateDateRegisteredAtSchool(ByVal rowIndex As Integer)

        Dim columnValue As Object

        ' TheDate is passed raw, including DBNull, to GetDateRegisteredAtSchool.
        columnValue = ds.Tables(0).Rows(rowIndex).Item("TheDate")
        columnValue = GetDateRegisteredAtSchool(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DateRegistered", Nothing, Nothing, columnValue)
    End Sub

    Private Sub CreateLSENStatusID(ByVal rowIndex As Integer)

        Dim columnValue As Object

        ' LSENStatus is passed raw, including DBNull, to GetSNEStatus.
        columnValue = ds.Tables(0).Rows(rowIndex).Item("LSENStatus")
        columnValue = GetSNEStatus(columnValue)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SNEStatusID", Nothing, Nothing, columnValue)
    End Sub

    ''' <summary>
    ''' Reads AccessionNo once and passes it to both writers. The reason-left elements are therefore
    ''' emitted before the mortality element.
    ''' </summary>
    Private Sub CreateReasonLeftAndMortalityID(ByVal rowIndex As Integer)

        Dim columnValue As Object
        Dim accessionNo As String
        columnValue = GetItemValue(rowIndex, "AccessionNo")
        accessionNo = columnValue

        CreateReasonLeft(accessionNo)

        'MORTALITY
        CreateMortalityID(accessionNo)

    End Sub

    ''' <summary>
    ''' Writes extra-mural activities only when the caller reports that oldSamsTableExists is True.
    ''' LearnerActivities then receives year 0 and an empty activity value.
    ''' </summary>
    Private Sub CreateLearnerExtraMural(ByVal luritsNumber As String, ByVal learnerID As Integer, ByVal oldSamsTableExists As Boolean, ByVal yearNow As String)

        Dim currentSchoolYear As Integer

        'There has been a discription of this table in the old SAMS and it cannot be migrated so we
        'need to discuss this further before a final decision can be taken.

        Dim activitySem1Sem2 As Object = String.Empty

        If oldSamsTableExists = True Then

            currentSchoolYear = 0
            LearnerActivities(currentSchoolYear, activitySem1Sem2, luritsNumber, yearNow)
        End If

    End Sub

    Private Function GetLearnerParentTitle(ByVal columnValue As Object) As Object

        ' The value is turned into text with ToString before the title lookup, so DBNull reaches
        ' the helper as an empty string.
        Dim titleId As Object = SASAMSInterfaceHelpers.TitleHelper.GetTitleID(columnValue.ToString())
        Return titleId

    End Function

    ''' <summary>
    ''' Delegates the language lookup to LanguageHelper and returns its result unchanged.
    ''' </summary>
    Private Function GetLanguageID(ByVal Laguange As String) As Object

        Dim languageId As Object
        languageId = SASAMSInterfaceHelpers.LanguageHelper.GetLanguageID(Laguange)
        Return languageId

    End Function

    Private Function GetLearnerParentRelationShip(ByVal Relationship As String) As Object

        Dim relationshipId As Object
        ' Delegates the relationship lookup to ParentLearnerRelationshipHelper and returns its
        ' result unchanged.
        relationshipId = SASAMSInterfaceHelpers.ParentLearnerRelationshipHelper.GetParentLearnerRelationship(Relationship)
        Return relationshipId

    End Function

    ''' <summary>
    ''' Strips spaces, hyphens, parentheses, forward slashes and backslashes, and turns Nothing or
    ''' DBNull into an empty string. For example, "(012) 345-6789" becomes "0123456789". Other
    ''' characters, such as a leading plus sign, are kept.
    ''' </summary>
    Private Function GetTelephoneNumbers(ByVal columnValue As Object) As Object

        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = ""
        Else
            columnValue = columnValue.ToString.Trim().Replace(" ", "")
            columnValue = columnValue.ToString.Trim().Replace("-", "")
            columnValue = columnValue.ToString().Replace("(", "")
            columnValue = columnValue.ToString().Replace(")", "")
            columnValue = columnValue.ToString().Replace("/", "")
            columnValue = columnValue.ToString().Replace("\", "")


        End If
        Return columnValue

    End Function

    Private Function GetMaritalStatus(ByVal MaratialStatus As String) As Object

        Dim maritalStatusId As Object
        ' Delegates the marital-status lookup to MaritalStatusHelper and returns its result
        ' unchanged.
        maritalStatusId = SASAMSInterfaceHelpers.MaritalStatusHelper.GetMaritalStatusID(MaratialStatus)
        Return maritalStatusId

    End Function

    ''' <summary>
    ''' The physical address is written before the postal address, which fixes their element order.
    ''' </summary>
    Private Sub CreateParentAddress(ByVal learnerParent As ParentDetails)

        CreateParentPhysicalAddress(learnerParent)
        CreateParentPostalAddress(learnerParent)

    End Sub

    Private Sub CreateParentAddressOld(ByVal rowIndex1 As Integer)


    End Sub

End Class

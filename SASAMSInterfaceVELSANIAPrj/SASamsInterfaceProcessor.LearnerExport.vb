Imports SASAMSInterfaceHelpers
Imports System.Xml
Imports System.Configuration
Imports TaskScheduler
Imports System.ServiceModel


Partial Public Class SASamsInterfaceProcessor

#Region "Learners"

    Private Sub createLearnerInterface(ByVal transactionCategoryId As String)

        Dim monthCheck As Integer
        Dim fileDateStamp As String
        Dim exportTime As Date
        Dim LuritsNumberOriginal As String
        Dim learnerId As String

        ' Taken once so every learner exported in this run gets the same export time.
        exportTime = DateTime.Now

        Dim learnerDataFound As Boolean

        Dim _presentYear As String = Format(Date.Now(), "yyyy")

        fileDateStamp = String.Empty

        learnerId = ""

        learnerDataFound = False

        '- Check if the process has to run again at the end of this exercise
        CheckIfProcessShouldRunAgain(fileDateStamp)

        '- Check if this category is worth processing learners eg. Learner Exists, New Learner
        If Not (transactionCategoryId = "4" Or transactionCategoryId = "5" Or transactionCategoryId = "7" Or
                transactionCategoryId = "8" Or transactionCategoryId = "9" Or
                transactionCategoryId = "10" Or transactionCategoryId = "11" Or transactionCategoryId = "12") Then
            fileName = Nothing
            Exit Sub
        End If


        '- Check if this must run in the beginning of year
        monthCheck = Integer.Parse(ConfigurationManager.AppSettings.Get("MonthCheck"))
        ' When LoadForPreviousYear is true, category 9 produces no file in months before
        ' MonthCheck. For example, MonthCheck 3 skips January and February. A missing or
        ' non-numeric MonthCheck makes Integer.Parse throw.
        If String.Equals(ConfigurationManager.AppSettings.Get("LoadForPreviousYear"), "true",
                         StringComparison.CurrentCultureIgnoreCase) And DateTime.Now.Month < monthCheck And
           transactionCategoryId = 9 Then
            fileName = Nothing
            Exit Sub
        End If

        CreateRootNode(transactionCategoryId)

        '- Get data for this learner interface
        GetLearnerInfo(transactionCategoryId)

        If ds.Tables(0).Rows.Count <= 0 Then
            fileName = Nothing
            Exit Sub
        End If

        _dataFoundForExport = True

        headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)
        fileName = BuildFileName(transactionCategoryId, fileDateStamp)

        '################################  IMPORTANT  ####################################################
        ' This will always be retrieved from DB for learners since in most cases the Learner will be updated
        '- Load smaller datasets to perform in-memory queries for speed
        GetExtraMuralInBulk()
        GetSchoolMortalityInBulk("Learner")
        GetSchoolSubjectsInBulk()
        GetSchoolLearnerProgressionInBulk()
        GetSchoolDisciplinaryInBulk()
        GetSchoolAbsenteeismInBulk()
        GetSchoolSBAMarksInBulk()
        GetLearnerMovementInBulk()
        GetParentsInbulk()
        GetSchoolLearnerBarriersInBulk()

        Dim passCounter As Integer = 0

        Dim additionalTrailerHeaderRecords As Integer = 0

        Dim learnerRecords As Integer = 0

        ' Rows with index up to runAgainPosition were exported by an earlier run and are skipped.
        ' -1 means no earlier run. Either way, runAgainPosition ends up equal to passCounter, so
        ' after the loop it holds the index of the last row examined. For example, resuming at 999
        ' skips rows 0 to 999 and starts at row 1000.
        While passCounter < ds.Tables(0).Rows.Count
            If runAgainPosition <> -1 Then
                '- This process has run before on an earlier date
                If passCounter <= runAgainPosition Then
                    '- set the counter to the run again position
                    passCounter += 1
                    Continue While
                Else
                    '- Move on from where the process stopped earlier
                    runAgainPosition = runAgainPosition + 1
                End If

            Else
                '- First time around
                runAgainPosition = runAgainPosition + 1
            End If

            If Not correctLearnerRow(passCounter, transactionCategoryId) Then
                passCounter += 1
                Continue While
            End If

            learnerRecords = learnerRecords + 1

            learnerDataFound = True

            CreateTopLayoutNode(transactionCategoryId)

            learnerId = GetItemValue(passCounter, "ID")

            '- Get this learner's LuritsNumber
            If transactionCategoryId = "4" Then
                ' Category 4 always sends an empty LuritsNumber.
                LuritsNumberOriginal = ""
            Else
                LuritsNumberOriginal = GetItemValue(passCounter, "LuritsNumber")
            End If

            CreateEMISAndLearnerNumbersInCorrectSequence(transactionCategoryId, LuritsNumberOriginal)

            Select Case transactionCategoryId
                Case "4", "5", "7", "8", "9", "10", "11", "12"
                    ' This list matches the guard above, so every learner gets a Year element for
                    ' the current calendar year.
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Year", Nothing, Nothing, _presentYear)
            End Select

            CreateLearnerXmlFile(transactionCategoryId, passCounter, learnerId, LuritsNumberOriginal, additionalTrailerHeaderRecords)

            '- Update the last exported date
            UpdateLearnerControlFields(passCounter, exportTime)

            passCounter += 1

            ' The limit counts exported learners, not rows scanned, so rows skipped by
            ' correctLearnerRow do not use up the batch.
            If learnerRecords >= 1000 Then

                ' If the batch fills exactly at the last row, nothing remains, so no rerun is
                ' flagged.
                If passCounter >= ds.Tables(0).Rows.Count Then
                    'just incase the last record is the last in the table
                    Exit While
                End If

                runAgain = True
                runAgainDate = True
                Exit While
            End If

        End While

        ' All rows may have been skipped by the resume position or by correctLearnerRow; then no
        ' file is produced.
        If Not learnerDataFound Then
            'no learner row was exported in this run
            fileName = Nothing
            Exit Sub
        End If

        ' The trailer counts only the learners exported in this run.
        CreateAdditionalTrailerRecords(transactionCategoryId, additionalTrailerHeaderRecords, learnerRecords)

    End Sub


#End Region


End Class

Imports System.IO

Partial Public Class SASamsInterfaceProcessor

    'per instance variables

    ''' <summary>
    ''' Returns an empty string on success, "Invalid file path" for an empty path, or text starting
    ''' "During interface processing:" after an exception.
    ''' </summary>
    Public Function createInterfaceFiles(ByVal configurationBase As String, ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String, ByVal filePath As String, ByVal processingEnvironment As String) As String
        Dim message As String = ""
        Dim learnerRecordsProcessing As Boolean
        Dim sendingFilesCount As Integer
        Dim sendingFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim foundFile As String
        Dim result As String = ""
        Dim learnerAnaMarksProcessing As Boolean
        Dim personnelRecordsProcessing As Boolean
        Dim learnerAndPersonnelRecordsProcessing As Boolean
        Dim schoolRecordsProcessing As Boolean
        Dim schoolGovBodyProcessing As Boolean
        Dim seriousMisconductProcessing As Boolean

        Dim i As Integer

        ClearItems()

        configBase = configurationBase

        environment = processingEnvironment
        ' Only "o", "p" and "s" select a control database.
        If environment = "o" Then
            requestSystemConnection(configBase + "\SASAMSInterfaceControlPOP.mdb", "Admin", "<system-database-password>")
        End If
        If environment = "p" Then
            requestSystemConnection(configBase + "\SASAMSInterfaceControlProvince.mdb", "Admin", "<system-database-password>")
        End If
        If environment = "s" Then
            requestSystemConnection(configBase + "\SASAMSInterfaceControlSchool.mdb", "Admin", "<system-database-password>")
        End If
        requestConnection(databasePath, databaseUserId, databasePassword)

        If filePath.Length > 0 Then
            ' Collapses any run of backslashes to one; the loop is needed because Replace does not
            ' overlap pairs. For example, C:\data\\\out\ becomes C:\data\out\ and then C:\data\out
            ' once the single trailing backslash is removed. Later paths append "\sending" and
            ' similar without doubling separators.
            While filePath.Contains("\\")
                filePath = filePath.Replace("\\", "\")
            End While
            If filePath.EndsWith("\") Then
                filePath = filePath.Remove(filePath.LastIndexOf("\"), 1)
            End If
        Else
            ' Both connections were already requested above, so they and any open report writers
            ' are released before returning.
            releaseSystemConnection()
            releaseConnection()
            If Not (writestream Is Nothing) Then
                writestream.Close()
            End If
            If Not (rejectedListOfLearnersStream Is Nothing) Then
                rejectedListOfLearnersStream.Close()
            End If
            If Not (rejectedListOfPersonnelStream Is Nothing) Then
                rejectedListOfPersonnelStream.Close()
            End If
            Return "Invalid file path"
        End If

        Try

            'if it does not exist, create the sending directory in which to write the XML files to be extracted
            If Not My.Computer.FileSystem.DirectoryExists(filePath + "\sending") Then
                My.Computer.FileSystem.CreateDirectory(filePath + "\sending")
            End If

            'if it does not exist, create the sent directory in which to move the XML files to be imported
            If Not My.Computer.FileSystem.DirectoryExists(filePath + "\sent") Then
                My.Computer.FileSystem.CreateDirectory(filePath + "\sent")
            End If

            'if it does not exist, create the receiving directory in which to write the XML files that have been imported
            If Not My.Computer.FileSystem.DirectoryExists(filePath + "\receiving") Then
                My.Computer.FileSystem.CreateDirectory(filePath + "\receiving")
            End If

            'if it does not exist, create the updated directory in which to write the XML files that have been updated
            If Not My.Computer.FileSystem.DirectoryExists(filePath + "\updated") Then
                My.Computer.FileSystem.CreateDirectory(filePath + "\updated")
            End If

            'if it does not exist, create the errors directory in which to write the XML files that contain errors
            If Not My.Computer.FileSystem.DirectoryExists(filePath + "\errors") Then
                My.Computer.FileSystem.CreateDirectory(filePath + "\errors")
            End If

            'if it does not exist, create the processed directory in which to write the XML files that have been processed
            If Not My.Computer.FileSystem.DirectoryExists(filePath + "\processed") Then
                My.Computer.FileSystem.CreateDirectory(filePath + "\processed")
            End If

            ' Report names carry a minute stamp and the writers append. A second run in the same
            ' minute adds to the same file. If a writer is already set on this instance, it is
            ' kept and the new path is not opened.
            rejectedLearnersReportPath = filePath + "\errors\SASAMSInterface_" + emisNumber + "_Learner_Rejected_Report_" + Format(DateTime.Now(), "yyyyMMdd_HHmm") + ".txt"
            If rejectedListOfLearnersStream Is Nothing Then
                rejectedListOfLearnersStream = New StreamWriter(rejectedLearnersReportPath, True)
            End If

            rejectedPersonnelReportPath = filePath + "\errors\SASAMSInterface_" + emisNumber + "_Personnel_Rejected_Report_" + Format(DateTime.Now(), "yyyyMMdd_HHmm") + ".txt"
            If rejectedListOfPersonnelStream Is Nothing Then
                rejectedListOfPersonnelStream = New StreamWriter(rejectedPersonnelReportPath, True)
            End If

            ' The arrays start with the files already waiting in sending, and i continues after
            ' them, so files from this run are listed after earlier leftovers. fileNames holds
            ' bare names and filePaths full paths at the same index. With no leftovers the arrays
            ' start empty and the ReDim Preserve calls below grow them.
            sendingFiles = My.Computer.FileSystem.GetFiles(filePath + "\sending")
            sendingFilesCount = sendingFiles.Count
            ReDim fileNames(sendingFilesCount - 1)
            ReDim filePaths(sendingFilesCount - 1)

            i = 0
            For Each foundFile In sendingFiles
                foundFile = foundFile.Replace("/", "\")
                fileNames.SetValue(foundFile.Trim().Substring(foundFile.LastIndexOf("\") + 1), i)
                filePaths.SetValue(foundFile, i)
                i += 1
            Next

            _dataFoundForExport = False
            schoolRecordsProcessing = True

            'create the XML document
            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()

            'create the school XML file
            fileName = Nothing
            createSchoolInterface(filePath)
            ' Unlike the later record sets, the school interface is always built.
            ' extractInterfaceFiles is only tested before saving.
            If extractInterfaceFiles And Not fileName Is Nothing Then
                'save the school XML file
                xmlp.saveDocument(filePath + "\sending\" + fileName)

                'save the school XML file 
                ReDim Preserve fileNames(i)
                ReDim Preserve filePaths(i)
                fileNames.SetValue(fileName, i)
                filePaths.SetValue(filePath + "\sending\" + fileName, i)
                i += 1
            End If

            'close and release the system DB connection
            If dbSystemConnection.State = ConnectionState.Open Then
                releaseSystemConnection()

                If environment = "o" Then
                    requestSystemConnection(configBase + "\SASAMSInterfaceControlPOP.mdb", "Admin", "<system-database-password>")
                End If
                If environment = "p" Then
                    requestSystemConnection(configBase + "\SASAMSInterfaceControlProvince.mdb", "Admin", "<system-database-password>")
                End If
                If environment = "s" Then
                    requestSystemConnection(configBase + "\SASAMSInterfaceControlSchool.mdb", "Admin", "<system-database-password>")
                End If
                requestConnection(databasePath, databaseUserId, databasePassword)
            End If

            ' The phase flags decide which message the Catch block builds. Each one has to be
            ' switched on before its phase starts so a failure is attributed to the right phase.
            schoolRecordsProcessing = False
            learnerRecordsProcessing = True
            'create the student enrolled XML documents
            If extractInterfaceFiles Then
                'create the correction report for changed leaner records (student enrolled)
                writestream.WriteLine()
                writestream.WriteLine("CORRECTION REPORT FOR LEARNER RECORDS ON EMIS " + emisNumber + " AS AT " + Format(DateTime.Now(), "yyyy/MM/dd HH:mm"))
                writestream.WriteLine()

                'create the rejected list of records with a rejection reason (student enrolled)
                rejectedListOfLearnersStream.WriteLine()
                rejectedListOfLearnersStream.WriteLine("REJECTED LIST OF LEARNERS ON EMIS " + emisNumber + " AS AT " + Format(DateTime.Now(), "yyyy/MM/dd HH:mm"))
                rejectedListOfLearnersStream.WriteLine()
            End If
            ' Each learner category is built in a loop that repeats while the create call sets
            ' runAgain. Every pass starts a fresh XML document and can save one more file, so one
            ' category may produce several files. runAgainDate and runAgainPosition are reset
            ' around each loop so no category inherits the position of the one before.
            runAgainDate = False
            runAgainPosition = -1
            Do
                runAgain = False

                xmlp = New SASamsInterfaceXMLProcessor
                xmlp.createDocument()
                If extractInterfaceFiles Then
                    'create the sasams-learner.xml file for student enrolled
                    fileName = Nothing
                    createLearnerInterface("4")
                    If Not fileName Is Nothing Then
                        'save the learner XML file for student enrolled
                        xmlp.saveDocument(filePath + "\sending\" + fileName)

                        'save the learner XML file for student enrolled
                        ReDim Preserve fileNames(i)
                        ReDim Preserve filePaths(i)
                        fileNames.SetValue(fileName, i)
                        filePaths.SetValue(filePath + "\sending\" + fileName, i)
                        i += 1
                    End If
                End If

            Loop While runAgain
            runAgainDate = False
            runAgainPosition = -1
            Do
                runAgain = False

                'create the learner access method of transport XML document
                xmlp = New SASamsInterfaceXMLProcessor
                xmlp.createDocument()
                If extractInterfaceFiles Then
                    'create the sasams-learner.xml file for access method of transport
                    fileName = Nothing
                    createLearnerInterface("7")
                    If Not fileName Is Nothing Then
                        'save the learner XML file for access method of transport
                        xmlp.saveDocument(filePath + "\sending\" + fileName)

                        'save the learner XML file for access method of transport
                        ReDim Preserve fileNames(i)
                        ReDim Preserve filePaths(i)
                        fileNames.SetValue(fileName, i)
                        filePaths.SetValue(filePath + "\sending\" + fileName, i)
                        i += 1
                    End If
                End If

            Loop While runAgain
            runAgainDate = False
            runAgainPosition = -1
            Do
                runAgain = False

                'create the learner access mode of transport XML document
                xmlp = New SASamsInterfaceXMLProcessor
                xmlp.createDocument()
                If extractInterfaceFiles Then
                    'create the sasams-learner.xml file for access mode of transport
                    fileName = Nothing
                    createLearnerInterface("9")
                    If Not fileName Is Nothing Then
                        'save the learner XML file for access mode of transport
                        xmlp.saveDocument(filePath + "\sending\" + fileName)

                        'save the learner XML file for access mode of transport
                        ReDim Preserve fileNames(i)
                        ReDim Preserve filePaths(i)
                        fileNames.SetValue(fileName, i)
                        filePaths.SetValue(filePath + "\sending\" + fileName, i)
                        i += 1
                    End If
                End If

            Loop While runAgain
            runAgainDate = False
            runAgainPosition = -1
            Do
                runAgain = False

                'create the learner access modifications XML document
                xmlp = New SASamsInterfaceXMLProcessor
                xmlp.createDocument()
                If extractInterfaceFiles Then
                    'create the sasams-learner.xml file for access modifications
                    fileName = Nothing

                    createLearnerInterface("11")
                    If Not fileName Is Nothing Then
                        'save the learner XML file for access modifications
                        xmlp.saveDocument(filePath + "\sending\" + fileName)

                        'save the learner XML file for access modifications
                        ReDim Preserve fileNames(i)
                        ReDim Preserve filePaths(i)
                        fileNames.SetValue(fileName, i)
                        filePaths.SetValue(filePath + "\sending\" + fileName, i)
                        i += 1
                    End If
                End If

            Loop While runAgain
            runAgainDate = False
            runAgainPosition = -1
            learnerRecordsProcessing = False
            personnelRecordsProcessing = True
            'create the personnel XML documents
            If extractInterfaceFiles Then
                'create the correction report for changed personnel records 
                writestream.WriteLine()
                writestream.WriteLine("CORRECTION REPORT FOR EDUCATOR RECORDS ON EMIS " + emisNumber + " AS AT " + Format(DateTime.Now(), "yyyy/MM/dd HH:mm"))
                writestream.WriteLine()

                'create the rejected list of records with a rejection reason (student enrolled)
                rejectedListOfPersonnelStream.WriteLine()
                rejectedListOfPersonnelStream.WriteLine("REJECTED LIST OF PERSONNEL ON EMIS " + emisNumber + " AS AT " + Format(DateTime.Now(), "yyyy/MM/dd HH:mm"))
                rejectedListOfPersonnelStream.WriteLine()
            End If

            ' Personnel, governing body and misconduct categories run once each without a runAgain
            ' loop, so each produces at most one file.
            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing
                createPersonnelInterface("13")
                If Not fileName Is Nothing Then
                    'save the personnel XML file for student
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'save the personnel XML file for student
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing

                createPersonnelInterface("14")

                If Not fileName Is Nothing Then
                    'save the personnel XML file for student
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'save the personnel XML file for student
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing

                createPersonnelInterface("15")

                If Not fileName Is Nothing Then
                    'save the personnel XML file for student
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'save the personnel XML file for student
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing
                createPersonnelInterface("16")
                If Not fileName Is Nothing Then
                    'save the personnel XML file for student
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'create the personnel XML file for student
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing
                createPersonnelInterface("17")
                If Not fileName Is Nothing Then
                    'save the personnel XML file for student
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'create the personnel XML file for student
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            personnelRecordsProcessing = False

            schoolGovBodyProcessing = True

            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing
                createSchoolGovernanceInterface("31")
                If Not fileName Is Nothing Then
                    'save the school governing body XML file
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'create the school governing body XML file
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            schoolGovBodyProcessing = False

            seriousMisconductProcessing = True

            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            If extractInterfaceFiles Then
                fileName = Nothing
                createSeriousMisconductInterface("33")
                If Not fileName Is Nothing Then
                    'save the serious misconduct XML file
                    xmlp.saveDocument(filePath + "\sending\" + fileName)

                    'create the serious misconduct XML file
                    ReDim Preserve fileNames(i)
                    ReDim Preserve filePaths(i)
                    fileNames.SetValue(fileName, i)
                    filePaths.SetValue(filePath + "\sending\" + fileName, i)
                    i += 1
                End If
            End If

            seriousMisconductProcessing = False

            'based on the "18" and "19" files in the receiving files there may be actions that need to be taken as a result
            'of reset transaction sequence numbers file transaction generated file
            If checkForTxSequenceReset = True Then
                For Each foundFile In My.Computer.FileSystem.GetFiles(filePath + "\receiving")
                    foundFile = foundFile.Replace("/", "\")
                    'create the XML document
                    xmlp = New SASamsInterfaceXMLProcessor
                    xmlp.createDocument()
                    xmlp.getDocument(foundFile, "sasams")
                    checkTxSequenceNumbers(foundFile, xmlp)
                Next
            End If

            'if for each file in the receiving directory
            If updateFeedbackFiles Then
                For Each foundFile In My.Computer.FileSystem.GetFiles(filePath + "\receiving")
                    foundFile = foundFile.Replace("/", "\")
                    'create the XML document
                    xmlp = New SASamsInterfaceXMLProcessor
                    xmlp.createDocument()
                    xmlp.getDocument(foundFile, "sasams")
                    ' A feedback file that fails to update is moved to errors, overwriting any
                    ' file of the same name. The exception is rethrown, so the remaining receiving
                    ' files are not processed in this call.
                    If isValidFeedbackFile(foundFile) Then
                        Try
                            updateFeedbackRecordStatus(foundFile)
                        Catch ex As Exception
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Throw ex
                        End Try
                    End If
                Next

            End If

            'if successfully imported archive/backup the re-configured source SAMS school database 
            If environment = "p" And extractInterfaceFiles Then

                'move the imported province raw SAMS school database file from the receiving directory to the backup directory
                result = databasePath.Remove(databasePath.LastIndexOf("\"))
                result = result.Remove(result.LastIndexOf("\")) + "\SASAMSInterfaceProvinceDatabasesProcessed\"
                My.Computer.FileSystem.CopyFile(databasePath, result + databasePath.Substring(databasePath.LastIndexOf("\")).TrimEnd("_"c) + "_" + Format(DateTime.Now(), "yyyyMMdd_HHmm"), True)

            End If

            'close database connection
            releaseConnection()

            ' The school database deployment code and dates advance only when an extraction ran.
            ' The feedback date below is set on every successful call.
            If extractInterfaceFiles Then
                schoolDatabaseDeploymentCode = deploymentCode
                schoolDatabaseDeploymentDate = deploymentDate
                schoolDatabaseExtractionDate = DateTime.Now()
                ' writestream is closed here without a Nothing check, so it must be open whenever
                ' extractInterfaceFiles is set.
                writestream.Close()
                If Not (rejectedListOfLearnersStream Is Nothing) Then
                    rejectedListOfLearnersStream.Close()
                End If
                If Not (rejectedListOfPersonnelStream Is Nothing) Then
                    rejectedListOfPersonnelStream.Close()
                End If
            End If


            schoolDatabaseFeedbackDate = DateTime.Now()
            ' This runs before the system connection is released.
            setSchoolDatabaseData()
            releaseSystemConnection()
            If Not xmlp Is Nothing Then
                xmlp = Nothing
            End If

            'end the transaction
            If message <> "" Then
                ' message is only assigned in the Catch block, so on this path it is empty and the
                ' result is an empty string.
                result = message + " (Staff interface processing ended successfully)"
            Else
                result = ""
            End If

        Catch ex As Exception
            ' The first true flag wins, so the order of these tests matters. If no phase flag is
            ' set, the failure is reported as feedback file processing.
            If schoolRecordsProcessing Then
                message = "School interface processing: " + ex.Message + " (Learner & educator interface processing suspended)"
            ElseIf learnerAnaMarksProcessing Then
                message = "Learner ANA marks interface processing: " + ex.Message + " (Learner ANA marks interface processing suspended)"
            ElseIf learnerRecordsProcessing Then
                message = "Learner interface processing: " + ex.Message + " (educator interface processing suspended)"
            ElseIf personnelRecordsProcessing Then
                message = "Educator interface processing: " + ex.Message + " (Learner and school interface processing ended successfully)"
            ElseIf learnerAndPersonnelRecordsProcessing Then
                message = "Staff interface processing: " + ex.Message + " (Learner, school and educator interface processing ended successfully)"
            ElseIf schoolGovBodyProcessing Then
                message = "School Governing Body interface processing: " + ex.Message + " (School Governing Body interface processing ended successfully)"
            ElseIf seriousMisconductProcessing Then
                message = "Serious Misconduct interface processing: " + ex.Message + " (Serious Misconduct interface processing ended successfully)"
            Else
                message = "Feedback File Processing: " + ex.Message + " (learner, school, educator and staff processing ended successfully)"
            End If
            ' The stack trace is included so the returned text is enough to locate the failure.
            message = message + vbCrLf + "Stack" + ex.StackTrace.ToString() + vbCrLf

            ' On a province failure, the database is copied to the Failed folder the same way. The
            ' sending directory is merged into errors, overwriting files of the same name, and
            ' then recreated empty so the next run starts without the failed files.
            If environment = "p" Then

                'move the imported province raw SAMS school database file from the receiving directory to the errors directory
                result = databasePath.Remove(databasePath.LastIndexOf("\"))
                result = result.Remove(result.LastIndexOf("\")) + "\SASAMSInterfaceProvinceDatabasesFailed\"
                My.Computer.FileSystem.CopyFile(databasePath, result + databasePath.Substring(databasePath.LastIndexOf("\")).TrimEnd("_"c) + "_" + Format(DateTime.Now(), "yyyyMMdd_HHmm"), True)

                If Not xmlp Is Nothing Then
                    xmlp = Nothing
                End If

                My.Computer.FileSystem.MoveDirectory(filePath + "/sending", filePath + "/errors", True)
                If Not My.Computer.FileSystem.DirectoryExists(filePath + "\sending") Then
                    My.Computer.FileSystem.CreateDirectory(filePath + "\sending")
                End If
                ReDim fileNames(0)
                ReDim filePaths(0)

            End If

            If Not writestream Is Nothing Then
                writestream.Close()
            End If
            If Not (rejectedListOfLearnersStream Is Nothing) Then
                rejectedListOfLearnersStream.Close()
            End If
            If Not (rejectedListOfPersonnelStream Is Nothing) Then
                rejectedListOfPersonnelStream.Close()
            End If
            releaseConnection()
            releaseSystemConnection()
            Return "During interface processing: " + message + " (database and interface files moved respective error directories)"

        End Try

        Return result
    End Function

    ''' <summary>
    ''' processingEnvironment is stored in the instance field environment. The system connection
    ''' step also uses configBase, so it must already hold the right value on this instance.
    ''' </summary>
    Public Function ImportFeedbackFiles(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String, ByVal filePath As String, ByVal processingEnvironment As String) As String
        Dim transactionCategoryIdText As String
        Dim transactionCategoryId As String
        Dim foundFile As String
        Dim message As String = ""

        environment = processingEnvironment
        If environment = "s" Then
            requestSystemConnection(configBase + "\SASAMSInterfaceControlSchool.mdb", "Admin", "<system-database-password>")
        End If
        requestConnection(databasePath, databaseUserId, databasePassword)
        dbConnection.Open()
        da = New System.Data.OleDb.OleDbDataAdapter()

        If filePath.Length > 0 Then
            While filePath.Contains("\\")
                filePath = filePath.Replace("\\", "\")
            End While
            If filePath.EndsWith("\") Then
                filePath = filePath.Remove(filePath.LastIndexOf("\"), 1)
            End If
        Else
            releaseSystemConnection()
            releaseConnection()
            If Not (writestream Is Nothing) Then
                writestream.Close()
            End If
            Return "Invalid file path"
        End If

        'for all files in the receiving directory
        For Each foundFile In My.Computer.FileSystem.GetFiles(filePath)
            foundFile = foundFile.Replace("/", "\")

            'create the XML document
            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            xmlp.getDocument(foundFile, "sasams")

            If isValidFeedbackFile(foundFile) Then
                'function numbers below are part of transactions code
                transactionCategoryIdText = xmlp.getAnyNodeValue("//TransactionCategoryID")
                ' A missing TransactionCategoryID becomes an empty string, which matches no case,
                ' so the file is skipped.
                If transactionCategoryIdText Is Nothing Then
                    transactionCategoryId = ""
                Else
                    transactionCategoryId = transactionCategoryIdText.Trim()
                End If
                ' A failure in one file is added to the returned text and the loop moves on to the
                ' next. The method returns an empty string when every file was imported.
                Try
                    Select Case transactionCategoryId
                        Case "18"
                            ImportSchoolRecord(foundFile)
                        Case "19"
                            ImportLearnerRecords(foundFile)
                        Case "20"
                            importEducatorRecords(foundFile)
                    End Select
                Catch ex As Exception
                    message = message + foundFile + ": " + ex.Message + vbCrLf
                End Try
            End If

        Next

        Return message
    End Function

    ''' <summary>
    ''' Resets the transaction sequence number only when every type 1 record names this instance's
    ''' provinceId and emisNumber and carries a TransactionCategoryID. Any missing or differing
    ''' value returns without a reset.
    ''' </summary>
    Public Sub checkTxSequenceNumbers(ByVal foundFile As String, ByVal xmlp As SASamsInterfaceXMLProcessor)
        Dim value As String
        Dim headerRecordNode As System.Xml.XmlElement
        Dim nodeSet As System.Xml.XmlNodeList
        Dim transactionCategoryId As String = ""

        nodeSet = xmlp.getAnyNodeSet("//Record[@type=""1""]")
        If nodeSet Is Nothing Then
            Return
        End If

        ' transactionCategoryId keeps the value from the last record. If the node list is empty,
        ' the loop is skipped and a reset below runs with an empty category.
        For Each headerRecordNode In nodeSet

            value = xmlp.getAnyNodeValueInNodeSet("./ProvinceID", headerRecordNode)
            If value Is Nothing Then
                Return
            End If
            If value <> provinceId Then
                Return
            End If

            value = xmlp.getAnyNodeValueInNodeSet("./EmisNumber", headerRecordNode)
            If value Is Nothing Then
                Return
            End If
            If value <> emisNumber Then
                Return
            End If

            value = xmlp.getAnyNodeValueInNodeSet("./TransactionCategoryID", headerRecordNode)
            If value Is Nothing Then
                Return
            Else
                transactionCategoryId = value.Trim()
            End If

        Next headerRecordNode

        'check for reset type
        value = xmlp.getAnyNodeValue("//ProblemHeader")
        If value Is Nothing Then
            Return
        Else
            ' A schema validation problem causes no reset and no move, so the file stays in
            ' receiving and the feedback update pass still sees it.
            If value.StartsWith("The schema structure didn't validate:") Then
                'nothing to do yet
            ElseIf value.StartsWith("The EMIS number") Then
                ' After the reset, the file goes to errors, overwriting any file of the same name.
                ' This keeps the update pass from importing it. The path must contain a
                ' \receiving\ segment for the move to change directory.
                resetSequenceNumber(emisNumber, transactionCategoryId, 0)
                If My.Computer.FileSystem.FileExists(foundFile) Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                End If
            ElseIf value.StartsWith("This school is") Then
                resetSequenceNumber(emisNumber, transactionCategoryId, 0)
                If My.Computer.FileSystem.FileExists(foundFile) Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' This only builds the connection object; opening it is left to its users.
    ''' </summary>
    Private Sub requestSystemConnection(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String)
        'request a system database connection 
        dbSystemConnection = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databasePath + ";User Id=" + databaseUserId + ";Jet OLEDB:Database Password=" + databasePassword)
    End Sub

    Private Sub requestConnection(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String)
        'request a database connection 
        dbConnection = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databasePath + ";User Id=" + databaseUserId + ";Jet OLEDB:Database Password=" + databasePassword)
    End Sub

    ''' <summary>
    ''' The system connection is closed and disposed only when dsSystem has been assigned; otherwise
    ''' it is left as it is.
    ''' </summary>
    Private Sub releaseSystemConnection()

        'release the system database connection
        If Not (dsSystem Is Nothing) Then
            dbSystemConnection.Close()
            dbSystemConnection.Dispose()
        End If
    End Sub

End Class

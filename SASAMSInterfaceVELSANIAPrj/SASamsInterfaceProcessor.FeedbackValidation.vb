' Checks a loaded SA-SAMS feedback XML document against the expected province and EMIS number and
' for required summary nodes. Each rejected file is moved from its receiving path to the matching
' errors path. Validation reads from the shared xmlp document, so getDocument must have loaded the
' file first. The console test entry point sets fixed province and EMIS values, opens the database
' connection, prepares output folders, loads and validates the file, and updates record status
' only when validation passes. Connections and the write stream are released whether processing
' finishes or throws.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports SASAMSInterfaceHelpers
Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' The first failed check moves the file and returns False. A problem header never rejects the
    ''' file; it only sets problemHeaderType.
    ''' </summary>
    Private Function isValidFeedbackFile(ByVal foundFile As String) As Boolean
        Dim numberOfRows As Integer
        Dim TransactionCategoryID As Integer, numberOfSuccesses As Integer, numberOfErrors As Integer
        Dim numberOfRecords As Integer
        Dim nodeValue As String


        'validate provinceName
        nodeValue = xmlp.getAnyNodeValue("//ProvinceID")
        ' A missing ProvinceID node is treated the same as a mismatched one.
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        If nodeValue <> provinceId Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If

        'validate emisNumber
        nodeValue = xmlp.getAnyNodeValue("//EmisNumber")
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        If nodeValue <> emisNumber Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If

        'validate fields only if problemHeader is blank
        nodeValue = xmlp.getAnyNodeValue("//ProblemHeader")
        ' problemHeaderType is shared state reset on every call. It stays "" when the header is
        ' absent, empty or a schema-validation message. Otherwise the first matching phrase
        ' decides, e.g. "The sequence number expected was 5" gives "UnexpectedSequenceNumber".
        problemHeaderType = ""
        If Not nodeValue Is Nothing Then
            If Not nodeValue.Equals("") Then
                If Not nodeValue.Contains("The schema structure didn't validate:") Then
                    If nodeValue.Contains("The EMIS number") Then
                        problemHeaderType = "NoEMISNumber"
                    ElseIf nodeValue.Contains("The sequence number expected was") Then
                        problemHeaderType = "UnexpectedSequenceNumber"
                    ElseIf nodeValue.Contains("This school is") Then
                        problemHeaderType = "InvalidSchoolStatus"
                    Else
                        problemHeaderType = "UnknownError"
                    End If

                End If
            End If
        End If

        'validate RecordsMissing is blank
        nodeValue = xmlp.getAnyNodeValue("//RecordsMissing")
        ' Any non-Nothing value here, including an empty string, rejects the file.
        If Not nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If

        'validate SuccessErrorTotals
        nodeValue = xmlp.getAnyNodeValue("//SuccessErrorTotals")
        ' Only the presence of SuccessErrorTotals is checked; its value is not used.
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        'validate TransactionCategoryID
        nodeValue = xmlp.getAnyNodeValue("//TransactionCategoryID")
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        ' CInt throws on non-numeric text; the exception leaves this method without moving the
        ' file.
        TransactionCategoryID = CInt(nodeValue.Trim)
        'numberOfSuccesses
        nodeValue = xmlp.getAnyNodeValue("//NumberOfSuccesses")
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        numberOfSuccesses = CInt(nodeValue)

        'check if we need to roll back the Sequence Number if processing have 0 records processed successfully
        If numberOfSuccesses = 0 Then
            ' The rollback runs before NumberOfErrors and NumberOfRecords are checked. A file
            ' later rejected for a missing node has already had its sequence number rolled back.
            rollBackSequenceNumber(emisNumber, CStr(TransactionCategoryID))
        End If
        'numberOfErrors
        nodeValue = xmlp.getAnyNodeValue("//NumberOfErrors")
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        numberOfErrors = CInt(nodeValue)
        'numberOfRecords
        nodeValue = xmlp.getAnyNodeValue("//NumberOfRecords")
        If nodeValue Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Return False
        End If
        ' The NumberOfRecords presence check above applies whatever the header, but the counts are
        ' parsed only when no problem header was classified.
        If problemHeaderType = "" Then
            numberOfRecords = CInt(nodeValue)
            numberOfRows = numberOfSuccesses + numberOfErrors

        End If
        ' True is returned even when problemHeaderType is set, so callers must read that field as
        ' well.
        Return True
    End Function
    Public Function testFeedbackProcessor(ByVal databasePath As String, ByVal databaseUserId As String, _
                                          ByVal databasePassword As String, ByVal filePath As String, _
                                          ByVal feedbackFilePath As String, ByVal processingEnvironment As String) As String
        'this is used to test processing from a console application
        provinceId = 2
        ' These fixed values are what the ProvinceID and EmisNumber nodes are compared against.
        emisNumber = "200100027"
        Dim errorString As String
        errorString = ""
        environment = processingEnvironment

        ' The connection is opened before the path check, which is why the empty-path branch
        ' releases it.
        requestConnection(databasePath, databaseUserId, databasePassword)
        If filePath.Length > 0 Then
            If filePath.EndsWith("\") Then
                ' The trailing backslash is dropped so folder names append with one separator,
                ' e.g. "C:\feeds\" becomes "C:\feeds" and then "C:\feeds\errors".
                filePath = filePath.Remove(filePath.LastIndexOf("\"), 1)
            End If
        Else
            releaseSystemConnection()
            releaseConnection()
            If Not writestream Is Nothing Then
                writestream.Close()
            End If
            Return "Invalid file path"
        End If
        Try
            ' These folders are built from filePath, while rejected files move to a path derived
            ' from feedbackFilePath.
            If Not My.Computer.FileSystem.DirectoryExists(filePath & "\updated") Then
                My.Computer.FileSystem.CreateDirectory(filePath & "\updated")
            End If
            If Not My.Computer.FileSystem.DirectoryExists(filePath & "\errors") Then
                My.Computer.FileSystem.CreateDirectory(filePath & "\errors")
            End If
            If Not My.Computer.FileSystem.DirectoryExists(filePath & "\processed") Then
                My.Computer.FileSystem.CreateDirectory(filePath & "\processed")
            End If
            ' A new processor is built on each call, and the document must be created and loaded
            ' before isValidFeedbackFile reads it.
            xmlp = New SASamsInterfaceXMLProcessor()
            xmlp.createDocument()
            xmlp.getDocument(feedbackFilePath, "sasams")
            ' A rejected file is already in errors and updates nothing.
            If isValidFeedbackFile(feedbackFilePath) Then
                updateFeedbackRecordStatus(feedbackFilePath)
            End If


        Catch ex As Exception
            ' The exception message is returned, and the Finally block still releases both
            ' connections and the stream.
            Return ex.Message
        Finally
            releaseSystemConnection()
            releaseConnection()
            If Not writestream Is Nothing Then
                writestream.Close()
            End If
        End Try
        ' "Done" is returned whether or not the file passed validation.
        Return "Done"
    End Function

End Class

' Uploads local files to the school systems data service and fetches feedback back from it. Each
' method opens its own SchoolSystemsDataServiceClient, sets TLS 1.2 and closes the client after
' one call. Feedback is either saved by name to a folder or returned whole to the caller.
Imports System.ServiceModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net

Public Class WCFServiceProcessor

    ''' <summary>
    ''' Reused as the loop variable in ReceiveFilesFromTest, so after that method runs it still
    ''' holds the last feedback file visited.
    ''' </summary>
    Private feedbackFile As Object

    Public Function UploadFilesToTest(ByVal fileName As String, ByVal filePath As String, ByVal emisNumber As String) As String

        Dim transactionFile As LURITSWCFServiceTest.TransactionFile = New LURITSWCFServiceTest.TransactionFile
        transactionFile.FileName = fileName
        transactionFile.Content = File.ReadAllBytes(filePath)
        transactionFile.NationalEmisNumber = emisNumber


        Dim serviceClient As New LURITSWCFServiceTest.SchoolSystemsDataServiceClient

        ' SecurityProtocol is a process-wide static setting, so this also applies to later
        ' connections the application opens.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim result As Object = serviceClient.UploadTransactionFile(transactionFile)
        serviceClient.Close()
        ' A reply of Nothing or empty text becomes Success, and any other text, such as an error
        ' message, is returned as is.
        Return IIf(String.IsNullOrEmpty(result), "Success", result)

    End Function

    ''' <summary>
    ''' Downloads every feedback file for emisNumber and writes the ones named fileName,
    ''' ignoring case, into the folder filePath. Returns True when the service sent at least one
    ''' file of that name. Returns False on a null reply or any exception.
    ''' </summary>
    Public Function ReceiveFilesFromTest(ByVal fileName As String, ByVal filePath As String, ByVal emisNumber As String) As Boolean
        Try
            Dim i = 0

            Dim serviceClient As New LURITSWCFServiceTest.SchoolSystemsDataServiceClient
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12


            Dim feedback As Object = serviceClient.DownloadFeedbackFile(emisNumber)
            serviceClient.Close()
            If feedback Is Nothing Or feedback Is DBNull.Value Then Return False
            For Each feedbackFile In feedback.FeedbackFiles
                If String.Equals(feedbackFile.FileName, fileName, StringComparison.InvariantCultureIgnoreCase) Then
                    i += 1
                    Dim combinedPath As Object = Path.Combine(filePath, fileName)
                    ' Every match is written to the same path with FileMode.Create, so two entries
                    ' named a.txt leave only the second one's bytes while i reaches 2.
                    Using file As New FileStream(filePath & "\" & fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                        file.Write(feedbackFile.Content, 0, feedbackFile.Content.Length)
                    End Using
                End If
            Next
            Return IIf(i > 0, True, False)
        Catch
            Return False
        End Try

    End Function

    Public Function ReceiveAllFeedbackFiles(ByVal emisNumber As String)
        ' Starts as DBNull.Value, so a failure creating the client or calling the service returns
        ' DBNull.Value instead of throwing.
        Dim result As Object = DBNull.Value
        Try
            Dim serviceClient As New LURITSWCFServiceTest.SchoolSystemsDataServiceClient
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim feedback As Object = serviceClient.DownloadFeedbackFile(emisNumber)
            serviceClient.Close()
            result = feedback
        Catch
        End Try
        Return result
    End Function
End Class

' A stand-in for the registration web service, for running here. It is not the real service: it
' hosts the client's own contract (LURITSWCFServiceTest.ISchoolSystemsDataService) with
' BasicHttpBinding on 127.0.0.1, keeps each upload under <storage>\<emis>\ and works out a feedback
' file from the upload's content, in the shape isValidFeedbackFile and updateFeedbackRecordStatus
' read.
'
' Usage: mono RegistrationService.exe [port] [storage folder]   (defaults 8731 and .\storage)
' Enter stops it; started with no console input it runs until killed.
'
' Its own rules, so a result can be explained from the upload alone:
' - An upload is refused (a reply other than "") when the EMIS number is not nine digits without a
'   leading 0, the name is not <product>Interface_<emis>_Tx<nn>_<yyyyMMdd>_<HHmm>.xml for that EMIS
'   number, the content is not gzip XML, or its header lacks TransactionCategoryID or names another
'   EMIS number.
' - Each type 2 record of the upload is one record of the feedback. It succeeds (StatusID 5,
'   ReasonCodeID 0, Record type 3) when its EmisNumber is the file's and its required fields are
'   filled in; otherwise it fails (StatusID 4, Record type 4) with ReasonCodeID 2 for another EMIS
'   number or 1 for a missing field. Required: category 4 AccessionNo, LearnerSurname, LearnerName1
'   and BirthDate; personnel PersonnelType and the encrypted ID number; any other record its
'   AccessionNo if it has one, else its LearnerNumber if it has one (a school record: EmisNumber).
' - The header's ProvinceID, EmisNumber, TransactionCategoryID and SequenceNumber are echoed as
'   sent (so category 5 comes back as 7 and 17 as 14, as the client writes them).
' - A successful learner record sent without a LearnerNumber gets a nine-digit one, kept per EMIS
'   number and AccessionNo in <storage>\LearnerNumbers.txt, so a resent learner keeps its number.
' - Personnel ID numbers are encrypted for the real service's key, so personnel records are counted
'   in the totals but get no result record (the client could not match them without the ID).
' - Feedback files are handed back on every download, never only once: the client downloads after
'   uploading and skips the feedback of files sent in the same run, expecting it again next run.
' - When a file has failed records, a plain text report named like the feedback file with .txt is
'   kept too, which the client asks for and puts into errors\.
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports SASAMSInterfaceVELSANIAPrj
Imports SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest

Module RegistrationServiceMain

    Sub Main(ByVal cmdArgs() As String)
        Dim port As Integer = 8731
        Dim storagePath As String = "storage"

        If cmdArgs.Length > 0 Then
            port = CInt(cmdArgs(0))
        End If
        If cmdArgs.Length > 1 Then
            storagePath = cmdArgs(1)
        End If
        storagePath = Path.GetFullPath(storagePath)
        Directory.CreateDirectory(storagePath)

        ' The whole upload and the whole Feedback reply travel in one message.
        Dim binding As New BasicHttpBinding
        binding.MaxReceivedMessageSize = Integer.MaxValue
        binding.MaxBufferSize = Integer.MaxValue
        binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        ' Exact keeps the listener on 127.0.0.1; the default wildcard makes Mono listen on all
        ' addresses.
        binding.HostNameComparisonMode = HostNameComparisonMode.Exact

        Dim address As String = "http://127.0.0.1:" & port & "/SchoolSystemsDataService"
        Dim host As New ServiceHost(New SchoolSystemsDataService(storagePath))
        host.AddServiceEndpoint(GetType(ISchoolSystemsDataService), binding, address)
        host.Open()
        Console.WriteLine("RegistrationService ready on " & address & ", storage " & storagePath)

        ' ReadLine gives Nothing at once when there is no console input, as in the background.
        If Console.ReadLine() Is Nothing Then
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End If
        host.Close()
    End Sub

End Module

''' <summary>
''' One instance serves every call, one call at a time, so the storage folder needs no locking.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class SchoolSystemsDataService
    Implements ISchoolSystemsDataService

    Private storagePath As String

    Public Sub New(ByVal storagePath As String)
        Me.storagePath = storagePath
    End Sub

    Public Function UploadTransactionFile(ByVal transactionFile As TransactionFile) As String Implements ISchoolSystemsDataService.UploadTransactionFile
        Dim emisNumber As String = transactionFile.NationalEmisNumber
        Dim fileName As String = transactionFile.FileName
        Dim nameMatch As Match
        Dim upload As XmlDocument
        Dim header As XmlElement
        Dim result As String

        If emisNumber Is Nothing OrElse Not Regex.IsMatch(emisNumber, "^[1-9][0-9]{8}$") Then
            result = "Refused: the EMIS number '" & emisNumber & "' is not nine digits"
        Else
            ' The name the client builds and checks before it sends a file.
            nameMatch = Regex.Match(If(fileName, ""), "^([A-Za-z]+)Interface_([0-9]+)_Tx([0-9]+)_([0-9]{8})_([0-9]{4})\.xml$")
            If Not nameMatch.Success OrElse nameMatch.Groups(2).Value <> emisNumber Then
                result = "Refused: the file name '" & fileName & "' is not <product>Interface_" & emisNumber & "_Tx<nn>_<yyyyMMdd>_<HHmm>.xml"
            Else
                Try
                    upload = readUpload(transactionFile.Content)
                    header = upload.SelectSingleNode("//Header/Record[@type=""1""]")
                Catch ex As Exception
                    upload = Nothing
                    header = Nothing
                End Try
                If upload Is Nothing Then
                    result = "Refused: the file '" & fileName & "' is not gzip XML"
                ElseIf header Is Nothing OrElse nodeText(header, "TransactionCategoryID") = "" Then
                    result = "Refused: the file '" & fileName & "' has no header record with a TransactionCategoryID"
                ElseIf nodeText(header, "EmisNumber") <> emisNumber Then
                    result = "Refused: the header of '" & fileName & "' names EMIS number '" & nodeText(header, "EmisNumber") & "'"
                Else
                    Dim emisPath As String = Path.Combine(storagePath, emisNumber)
                    Directory.CreateDirectory(emisPath)
                    File.WriteAllBytes(Path.Combine(emisPath, fileName), transactionFile.Content)
                    ' The same replacement the client makes to ask for the feedback of an upload.
                    result = writeFeedback(upload, header, emisNumber, emisPath, fileName.Replace(nameMatch.Groups(1).Value & "Interface", "LURITSFeedbackFile"))
                    Console.WriteLine(Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & "  Upload " & fileName & ": " & result)
                    Return ""
                End If
            End If
        End If

        Console.WriteLine(Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & "  " & result)
        Return result
    End Function

    Public Function DownloadFeedbackFile(ByVal nationalEmisNumber As String) As Feedback Implements ISchoolSystemsDataService.DownloadFeedbackFile
        Return getFeedback(nationalEmisNumber, Nothing)
    End Function

    Public Function DownloadFeedbackFileByName(ByVal nationalEmisNumber As String, ByVal files() As String) As Feedback Implements ISchoolSystemsDataService.DownloadFeedbackFileByName
        Return getFeedback(nationalEmisNumber, files)
    End Function

    ''' <summary>
    ''' All feedback files and reports kept for the EMIS number, or only those named in fileNames
    ''' (ignoring case, as the client compares) when it is given. An unknown EMIS number gets an
    ''' empty list, not Nothing.
    ''' </summary>
    Private Function getFeedback(ByVal emisNumber As String, ByVal fileNames() As String) As Feedback
        Dim feedback As New Feedback
        Dim feedbackFiles As New List(Of FeedbackFile)
        Dim feedbackFile As FeedbackFile

        feedback.NationalEmisNumber = emisNumber
        ' The pattern also keeps the EMIS number from reaching outside the storage folder.
        If emisNumber IsNot Nothing AndAlso Regex.IsMatch(emisNumber, "^[1-9][0-9]{8}$") AndAlso Directory.Exists(Path.Combine(storagePath, emisNumber)) Then
            For Each feedbackPath As String In Directory.GetFiles(Path.Combine(storagePath, emisNumber), "LURITSFeedbackFile_*")
                If fileNames Is Nothing OrElse Array.Exists(fileNames, Function(name) String.Equals(name, Path.GetFileName(feedbackPath), StringComparison.InvariantCultureIgnoreCase)) Then
                    feedbackFile = New FeedbackFile
                    feedbackFile.FileName = Path.GetFileName(feedbackPath)
                    feedbackFile.Content = File.ReadAllBytes(feedbackPath)
                    feedbackFiles.Add(feedbackFile)
                End If
            Next
        End If
        feedback.FeedbackFiles = feedbackFiles.ToArray

        Console.WriteLine(Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & "  Download for EMIS '" & emisNumber & "': " & feedbackFiles.Count & " file(s)")
        Return feedback
    End Function

    ''' <summary>
    ''' Decompresses as SASamsInterfaceXMLProcessor.getDocument does, but decrypts nothing: the
    ''' encrypted ID numbers are left as EncryptedData elements.
    ''' </summary>
    Private Function readUpload(ByVal content() As Byte) As XmlDocument
        Dim upload As New XmlDocument

        Using compressedStream As New MemoryStream(content)
            Using decompressionStream As New GZipStream(compressedStream, CompressionMode.Decompress)
                Using uncompressedStream As New MemoryStream
                    decompressionStream.CopyTo(uncompressedStream)
                    upload.LoadXml(Encoding.UTF8.GetString(uncompressedStream.ToArray))
                End Using
            End Using
        End Using

        Return New SASamsInterfaceXMLProcessor().stripDocumentNamespace(upload)
    End Function

    ''' <summary>
    ''' Writes the feedback file (and, when a record failed, its report) into emisPath and returns
    ''' a one-line summary.
    ''' </summary>
    Private Function writeFeedback(ByVal upload As XmlDocument, ByVal header As XmlElement, ByVal emisNumber As String,
                                   ByVal emisPath As String, ByVal feedbackFileName As String) As String
        Dim category As String = nodeText(header, "TransactionCategoryID")
        Dim isPersonnel As Boolean = (category = "13" Or category = "14" Or category = "15" Or category = "16" Or category = "17")
        Dim xmlp As New SASamsInterfaceXMLProcessor
        Dim rootNode As XmlElement
        Dim headerNode As XmlElement
        Dim parentNode As XmlElement
        Dim resultNode As XmlElement
        Dim totalsNode As XmlElement
        Dim reasonCode As String
        Dim reasonText As String = ""
        Dim learnerNumber As String
        Dim numberOfRecords As Integer
        Dim numberOfSuccesses As Integer
        Dim numberOfErrors As Integer
        Dim report As New StringBuilder
        Dim reportPath As String = Path.Combine(emisPath, feedbackFileName.Replace(".xml", ".txt"))

        xmlp.createDocument()
        rootNode = xmlp.addChildOfRoot("LURITSFeedback")
        headerNode = xmlp.addChildOfChild(xmlp.addChildOfChild(rootNode, "Header"), "Record", "type", "1")
        xmlp.addChildOfChild(headerNode, "Filename", , , feedbackFileName)
        xmlp.addChildOfChild(headerNode, "ProvinceID", , , nodeText(header, "ProvinceID"))
        xmlp.addChildOfChild(headerNode, "EmisNumber", , , nodeText(header, "EmisNumber"))
        xmlp.addChildOfChild(headerNode, "TransactionCategoryID", , , category)
        xmlp.addChildOfChild(headerNode, "SequenceNumber", , , nodeText(header, "SequenceNumber"))
        xmlp.addChildOfChild(headerNode, "DateCreated", , , Format(Date.Now, "yyyy-MM-dd"))
        ' Left empty: this stand-in has no header-level problem to report.
        xmlp.addChildOfChild(headerNode, "ProblemHeader")

        For Each record As XmlElement In upload.SelectNodes("//Record[@type=""2""]")
            numberOfRecords += 1
            reasonCode = getReasonCode(record, category, emisNumber, reasonText)
            If reasonCode = "0" Then
                numberOfSuccesses += 1
            Else
                numberOfErrors += 1
                report.AppendLine("Record " & numberOfRecords & ": EmisNumber '" & nodeText(record, "EmisNumber") & "', AccessionNo '" & nodeText(record, "AccessionNo") &
                                  "', LearnerNumber '" & nodeText(record, "LearnerNumber") & "': " & reasonText)
            End If
            If isPersonnel Then
                Continue For
            End If

            ' The result record sits under the same wrapper elements as the uploaded record, e.g.
            ' LearnerInformation/LearnerBiographical, which the client's XPath expects.
            parentNode = rootNode
            For Each wrapperName As String In getWrapperNames(record)
                parentNode = xmlp.addChildOfChild(parentNode, wrapperName)
            Next
            resultNode = xmlp.addChildOfChild(parentNode, "Record", "type", IIf(reasonCode = "0", "3", "4"))
            xmlp.addChildOfChild(resultNode, "EmisNumber", , , nodeText(record, "EmisNumber"))
            If Not record.SelectSingleNode("LearnerNumber") Is Nothing Then
                learnerNumber = nodeText(record, "LearnerNumber")
                If reasonCode = "0" And (learnerNumber = "" Or learnerNumber = "0") And nodeText(record, "AccessionNo") <> "" Then
                    learnerNumber = getLearnerNumber(emisNumber, nodeText(record, "AccessionNo"))
                End If
                xmlp.addChildOfChild(resultNode, "LearnerNumber", , , learnerNumber)
            End If
            If Not record.SelectSingleNode("AccessionNo") Is Nothing Then
                xmlp.addChildOfChild(resultNode, "AccessionNo", , , nodeText(record, "AccessionNo"))
            End If
            xmlp.addChildOfChild(resultNode, "StatusID", , , IIf(reasonCode = "0", "5", "4"))
            xmlp.addChildOfChild(resultNode, "ReasonCodeID", , , reasonCode)
        Next

        totalsNode = xmlp.addChildOfChild(xmlp.addChildOfChild(rootNode, "SuccessErrorTotals"), "Record", "type", "9")
        xmlp.addChildOfChild(totalsNode, "NumberOfRecords", , , CStr(numberOfRecords))
        xmlp.addChildOfChild(totalsNode, "NumberOfSuccesses", , , CStr(numberOfSuccesses))
        xmlp.addChildOfChild(totalsNode, "NumberOfErrors", , , CStr(numberOfErrors))
        xmlp.saveDocument(Path.Combine(emisPath, feedbackFileName))

        ' A resent file that now has no failed records loses its old report.
        If numberOfErrors > 0 Then
            File.WriteAllText(reportPath, "Failed records in " & feedbackFileName & Environment.NewLine & report.ToString)
        ElseIf File.Exists(reportPath) Then
            File.Delete(reportPath)
        End If

        Return feedbackFileName & ", category " & category & ", " & numberOfRecords & " record(s), " & numberOfSuccesses & " success(es), " & numberOfErrors & " error(s)"
    End Function

    ''' <summary>
    ''' "0" when the record passes, "2" when its EmisNumber is not the file's, "1" when a required
    ''' field is missing or empty; reasonText says which, for the report.
    ''' </summary>
    Private Function getReasonCode(ByVal record As XmlElement, ByVal category As String, ByVal emisNumber As String, ByRef reasonText As String) As String
        Dim requiredNames() As String

        If nodeText(record, "EmisNumber") <> emisNumber Then
            reasonText = "EmisNumber is not the file's " & emisNumber
            Return "2"
        End If
        Select Case category
            Case "4"
                requiredNames = {"AccessionNo", "LearnerSurname", "LearnerName1", "BirthDate"}
            Case "13", "14", "15", "16", "17"
                ' The ID number arrives as EncryptedData, so only its presence can be checked.
                requiredNames = {"PersonnelType", "EncryptedData"}
            Case Else
                If Not record.SelectSingleNode("AccessionNo") Is Nothing Then
                    requiredNames = {"AccessionNo"}
                ElseIf Not record.SelectSingleNode("LearnerNumber") Is Nothing Then
                    requiredNames = {"LearnerNumber"}
                Else
                    requiredNames = {}
                End If
        End Select
        For Each requiredName As String In requiredNames
            If nodeText(record, requiredName) = "" Then
                reasonText = requiredName & " is missing or empty"
                Return "1"
            End If
        Next
        Return "0"
    End Function

    ''' <summary>
    ''' The learner number already given to this AccessionNo at this school, or the next free one
    ''' from 100000001 up. Lines are emis, AccessionNo and number, separated by tabs.
    ''' </summary>
    Private Function getLearnerNumber(ByVal emisNumber As String, ByVal accessionNo As String) As String
        Dim numbersPath As String = Path.Combine(storagePath, "LearnerNumbers.txt")
        Dim lines() As String = {}
        Dim parts() As String
        Dim learnerNumber As String

        If File.Exists(numbersPath) Then
            lines = File.ReadAllLines(numbersPath)
        End If
        For Each line As String In lines
            parts = line.Split(vbTab)
            If parts.Length = 3 AndAlso parts(0) = emisNumber AndAlso parts(1) = accessionNo Then
                Return parts(2)
            End If
        Next
        learnerNumber = CStr(100000001 + lines.Length)
        File.AppendAllText(numbersPath, emisNumber & vbTab & accessionNo & vbTab & learnerNumber & Environment.NewLine)
        Return learnerNumber
    End Function

    ''' <summary>
    ''' Names of the elements between the document element and the record, outermost first.
    ''' </summary>
    Private Function getWrapperNames(ByVal record As XmlElement) As List(Of String)
        Dim names As New List(Of String)
        Dim node As XmlNode = record.ParentNode

        Do While Not node Is record.OwnerDocument.DocumentElement
            names.Insert(0, node.Name)
            node = node.ParentNode
        Loop
        Return names
    End Function

    Private Function nodeText(ByVal element As XmlNode, ByVal childName As String) As String
        Dim child As XmlNode = element.SelectSingleNode(childName)

        If child Is Nothing Then
            Return ""
        End If
        Return child.InnerText.Trim
    End Function

End Class
